' Turns a header line plus CSV data lines into report definitions in the shared Reports
' collection. The header decides the separator and maps each known column name to its position. It
' also fixes two parallel lists that every data row then reuses: the parameter names in
' ReportColumns and the value slots in ReportParamValues. Each data row is split with quote
' handling, matched by name through Reports.GetReport, created with SecureAddReport when absent,
' converted column by column and written with one SecureSetReport_Parameter_Values call. A row
' that splits into the wrong number of fields, whose report can't be created, or that fails an
' integer conversion is recorded by number and gets no values, while the rows after it are still
' processed.
Partial Class OASReports
    ''' <summary>
    ''' Imports report definitions from CSV lines: the first element of ReportStrings is the header,
    ''' and each later element is one report. Missing reports are created, then every recognised
    ''' column is written to the report. CheckInstanceGUID is passed through to the add and set
    ''' calls. Returns two strings: "Success" or "Error", then a message with the added and updated
    ''' counts and, on error, the failing row numbers. ReportStrings must not be Nothing, since its
    ''' length is read before anything else.
    ''' </summary>
    Private Shared Function localCSVImportReports(ReportStrings As String(), CheckInstanceGUID As String) As String()
        ' Index 0 holds the status and index 1 the message. VB sizes arrays by upper bound, so
        ' this has two elements.
        Dim RetStrings(1) As String
        Dim RetVal As String = "? Reports Imported Successfully"
        ' ErrorVal collects failing data-row numbers as text. It stays empty only when every data
        ' row was applied, and that emptiness alone decides between Success and Error at the end.
        Dim ErrorVal As String = ""
        ' HeaderRow doubles as the header-seen flag. While it is empty, the next element of
        ' ReportStrings is treated as the header; once it holds a non-empty header, every later
        ' element is a data row.
        Dim HeaderRow As String = ""
        ' Separator holds one character as a string. It is set to a comma before the loop and may
        ' be replaced once, when the header is read, and every data row is then split on that same
        ' value.
        Dim Separator As String
        ' RowFields holds the header's split cells during the header pass and is rebuilt from
        ' empty for each data row; its length is what gets compared with HeaderCount.
        Dim RowStr As String
        Dim RowFields() As String
        ' Field is reused: during the header pass it holds one trimmed header name, and during a
        ' data row it collects the characters of the field being read.
        Dim Field As String
        ' HeaderCount counts every cell of the header, empty ones included. For example, "Report
        ' Name,XML File," splits into three cells, so each data row then needs three fields, which
        ' in practice means ending it with the separator as well.
        Dim HeaderCount As Integer
        ' SubTotal is the zero-based position of the header cell being examined. It starts at -1
        ' and is raised before each cell is checked, so the first cell gets position 0.
        Dim SubTotal As Integer
        ' AddedCount counts reports that a row created and could then find, and UpdateCount counts
        ' rows applied to reports that already existed. A created report is counted as added even
        ' if its row later fails the number check.
        Dim AddedCount As Integer = 0
        Dim UpdateCount As Integer = 0
        ' NumColumns holds the character length of the current data row, and RowNum is the
        ' character position within it during the scan; neither is a column or row count.
        Dim NumColumns As Integer
        Dim RowNum As Integer
        ' RowCount is raised once for each element after the header, before the field-count check,
        ' so a failing row still uses up its number.
        Dim RowCount As Integer = 0
        ' ReportName is the trimmed Report Name field of the row, used for the lookup, for the add
        ' and as the target of the parameter call.
        Dim ReportName As String
        ' Report is only used to learn whether the report exists; values are not written through
        ' it but by name through SecureSetReport_Parameter_Values.
        Dim Report As ClassReport
        Dim ExistingReport As Boolean
        '
        Dim ReportNameCol As Integer = -1
        ' Each ...Col variable, like ReportNameCol above, holds the zero-based header position of
        ' one recognised column, or -1 while that name has not been seen. They are set only while
        ' the header is read and are then used to index the fields of every data row.
        Dim XMLFileCol As Integer = -1
        Dim XMLReportCol As Integer = -1
        '
        Dim OutputTypeCol As Integer = -1
        Dim ImageTypeCol As Integer = -1
        Dim ExcelTypeCol As Integer = -1
        Dim OutputPathCol As Integer = -1
        Dim UseTagValueForOutputPathCol As Integer = -1
        Dim TagForOutputPathCol As Integer = -1
        '
        Dim AppendDateToFileNameCol As Integer = -1
        Dim AppendHourToFileNameCol As Integer = -1
        Dim AppendMinuteToFileNameCol As Integer = -1
        '
        Dim ExecutionTypeCol As Integer = -1
        ' Execution Rate and Offset Time are the only columns converted to integers, and the only
        ' ones whose conversion failure fails a row. The columns whose names end in Type, and Day
        ' Of Week, are mapped to enum members, and Time Of Day is turned into a TimeSpan.
        Dim ExecutionRateCol As Integer = -1
        Dim OffsetTimeCol As Integer = -1
        Dim TimeOfDayCol As Integer = -1
        Dim DayOfWeekCol As Integer = -1
        Dim DayOfMonthCol As Integer = -1
        Dim TagForExecutionCol As Integer = -1
        '
        Dim FilterTypeCol As Integer = -1
        Dim FilterFieldCol As Integer = -1
        Dim FilterCharCol As Integer = -1
        Dim CustomTimeCol As Integer = -1
        '
        Dim EmailEnableCol As Integer = -1
        Dim EmailWithoutGeneratingReportCol As Integer = -1
        Dim EmailFromCol As Integer = -1
        Dim EmailToCol As Integer = -1
        Dim UseTagValueForEMailToAddressCol As Integer = -1
        Dim TagForEMailToAddressCol As Integer = -1
        Dim EmailSubjectCol As Integer = -1
        Dim EmailSubjectAppendFileNameCol As Integer = -1
        Dim EmailSubjectAppendDateTimeCol As Integer = -1
        Dim EmailSubjectAppendDateTimeFormatCol As Integer = -1
        Dim EmailBodyCol As Integer = -1
        Dim EmailBodyAppendFileNameCol As Integer = -1
        Dim EmailBodyAppendDateTimeCol As Integer = -1
        Dim EmailBodyAppendDateTimeFormatCol As Integer = -1
        Dim EmailSmtpServerCol As Integer = -1
        '
        Dim PrinterNameToUseCol As Integer = -1
        Dim PrinterUseCustomSizeCol As Integer = -1
        Dim PrinterCustomHeightCol As Integer = -1
        Dim PrinterCustomWidthCol As Integer = -1
        '
        Dim EmailUseCredentialsCol As Integer = -1
        Dim EMailOutgoingPortNumberCol As Integer = -1
        Dim EMailUsernameCol As Integer = -1
        Dim EMailPasswordCol As Integer = -1
        '
        Dim QueryStringCol As Integer = -1
        Dim UseTagValueForQueryStringCol As Integer = -1
        Dim TagForQueryStringCol As Integer = -1
        Dim OverrideEntireDataSourceWithQueryStringCol As Integer = -1
        '
        Dim UseTagValueForConfirmationCol As Integer = -1
        Dim TagForConfirmationCol As Integer = -1
        '
        Dim UseTagValueForErrorsCol As Integer = -1
        Dim TagForErrorsCol As Integer = -1
        '
        Dim EMailCCAddressCol As Integer = -1
        Dim EMailSSLCol As Integer = -1
        Dim EmailSSL3Col As Integer = -1
        Dim EmailTLSCol As Integer = -1
        Dim EmailTLS11Col As Integer = -1
        Dim EmailTLS12Col As Integer = -1
        Dim AlternateMailConnectionCol As Integer = -1
        '
        'positions of the values in the parameter array
        Dim ReportNameIdx As Integer = -1
        ' An ...Idx is assigned only when its ...Col was found, so a column and its slot are
        ' either both -1 or both set. Idx values run from 0 upward in the order of the setup
        ' block, with no gaps.
        Dim XMLFileIdx As Integer = -1
        Dim XMLReportIdx As Integer = -1
        Dim OutputTypeIdx As Integer = -1
        Dim ImageTypeIdx As Integer = -1
        Dim ExcelTypeIdx As Integer = -1
        Dim OutputPathIdx As Integer = -1
        Dim UseTagValueForOutputPathIdx As Integer = -1
        Dim TagForOutputPathIdx As Integer = -1
        Dim AppendDateToFileNameIdx As Integer = -1
        Dim AppendHourToFileNameIdx As Integer = -1
        Dim AppendMinuteToFileNameIdx As Integer = -1
        Dim ExecutionTypeIdx As Integer = -1
        Dim ExecutionRateIdx As Integer = -1
        Dim OffsetTimeIdx As Integer = -1
        Dim TimeOfDayIdx As Integer = -1
        Dim DayOfWeekIdx As Integer = -1
        Dim DayOfMonthIdx As Integer = -1
        Dim TagForExecutionIdx As Integer = -1
        Dim FilterTypeIdx As Integer = -1
        Dim FilterFieldIdx As Integer = -1
        Dim FilterCharIdx As Integer = -1
        Dim CustomTimeIdx As Integer = -1
        Dim EmailEnableIdx As Integer = -1
        Dim EmailWithoutGeneratingReportIdx As Integer = -1
        Dim EmailFromIdx As Integer = -1
        Dim EmailToIdx As Integer = -1
        Dim UseTagValueForEMailToAddressIdx As Integer = -1
        Dim TagForEMailToAddressIdx As Integer = -1
        Dim EmailSubjectIdx As Integer = -1
        Dim EmailSubjectAppendFileNameIdx As Integer = -1
        Dim EmailSubjectAppendDateTimeIdx As Integer = -1
        Dim EmailSubjectAppendDateTimeFormatIdx As Integer = -1
        Dim EmailBodyIdx As Integer = -1
        Dim EmailBodyAppendFileNameIdx As Integer = -1
        Dim EmailBodyAppendDateTimeIdx As Integer = -1
        Dim EmailBodyAppendDateTimeFormatIdx As Integer = -1
        Dim EmailSmtpServerIdx As Integer = -1
        Dim PrinterNameToUseIdx As Integer = -1
        Dim EmailUseCredentialsIdx As Integer = -1
        Dim EMailOutgoingPortNumberIdx As Integer = -1
        Dim EMailUsernameIdx As Integer = -1
        Dim EMailPasswordIdx As Integer = -1
        Dim PrinterUseCustomSizeIdx As Integer = -1
        Dim PrinterCustomHeightIdx As Integer = -1
        Dim PrinterCustomWidthIdx As Integer = -1
        Dim QueryStringIdx As Integer = -1
        Dim UseTagValueForQueryStringIdx As Integer = -1
        Dim TagForQueryStringIdx As Integer = -1
        Dim OverrideEntireDataSourceWithQueryStringIdx As Integer = -1
        Dim UseTagValueForConfirmationIdx As Integer = -1
        Dim TagForConfirmationIdx As Integer = -1
        Dim UseTagValueForErrorsIdx As Integer = -1
        Dim TagForErrorsIdx As Integer = -1
        Dim EMailCCAddressIdx As Integer = -1
        Dim EMailSSLIdx As Integer = -1
        Dim EmailSSL3Idx As Integer = -1
        Dim EmailTLSIdx As Integer = -1
        Dim EmailTLS11Idx As Integer = -1
        Dim EmailTLS12Idx As Integer = -1
        Dim AlternateMailConnectionIdx As Integer = -1
        '
        Dim ReportColumns As New List(Of String)
        ' Starts empty. It is sized once from the header and then reused for every data row.
        Dim ReportParamValues(-1) As Object
        '
        Dim ReportArrayCounter As Integer = 0
        '
        If ReportStrings.GetLength(0) - 1 > 0 Then 'were there any reports?
            '
            Separator = ","
            '
            For Each RowStr In ReportStrings
                '
                If HeaderRow = "" Then
                    ' The first element is the header, and every later element is a data row. An
                    ' empty first element leaves HeaderRow empty and ends the import through the
                    ' missing Report Name check.
                    HeaderRow = RowStr
                    ' The separator is the character right after the first "Report Name" in the
                    ' header. For example, "Report Name;XML File" gives ";". With no character
                    ' after it, or no "Report Name" at all, it stays a comma. A space after
                    ' "Report Name" would itself become the separator, and a longer header name
                    ' that contains "Report Name" earlier in the row would be used instead.
                    Dim RNIndex As Integer = HeaderRow.IndexOf("Report Name")
                    ' IndexOf is case-sensitive here, so a header spelled "report name" leaves the
                    ' separator a comma. Because column names are matched case-sensitively too,
                    ' that header then fails the Report Name check.
                    If RNIndex >= 0 Then
                        ' RNIndex + 11 is the position just past the 11 characters of "Report
                        ' Name". For the header "Report Name|Output Type", RNIndex is 0 and the
                        ' character at 11 is "|", which becomes the separator.
                        If HeaderRow.Length > RNIndex + 11 Then Separator = HeaderRow.Substring(RNIndex + 11, 1)
                    End If
                    ' The header is split plainly, without the quote handling used for data rows.
                    ' Header names therefore cannot be quoted or contain the separator, since a
                    ' quoted name keeps its quotes and matches nothing.
                    RowFields = RowStr.Split(Separator)
                    ' HeaderCount is the field count that every data row must match.
                    HeaderCount = RowFields.GetLength(0)
                    SubTotal = -1
                    For Each Field In RowFields
                        SubTotal += 1
                        ' Names are trimmed but otherwise matched exactly and case-sensitively.
                        ' Unrecognised names are ignored but still count toward HeaderCount.
                        Field = Field.Trim
                        ' If a name appears twice, the later column wins, because each match
                        ' overwrites the stored position.
                        If Field = "Report Name" Then ReportNameCol = SubTotal
                        If Field = "XML File" Then XMLFileCol = SubTotal
                        If Field = "XML Report" Then XMLReportCol = SubTotal
                        If Field = "Output Type" Then OutputTypeCol = SubTotal
                        If Field = "Image Type" Then ImageTypeCol = SubTotal
                        If Field = "Excel Type" Then ExcelTypeCol = SubTotal
                        If Field = "Output Path" Then OutputPathCol = SubTotal
                        If Field = "Use Tag Value For Output Path" Then UseTagValueForOutputPathCol = SubTotal
                        If Field = "Tag For Output Path" Then TagForOutputPathCol = SubTotal
                        If Field = "Append Date To File Name" Then AppendDateToFileNameCol = SubTotal
                        If Field = "Append Hour To File Name" Then AppendHourToFileNameCol = SubTotal
                        If Field = "Append Minute To File Name" Then AppendMinuteToFileNameCol = SubTotal
                        If Field = "Execution Type" Then ExecutionTypeCol = SubTotal
                        If Field = "Execution Rate" Then ExecutionRateCol = SubTotal
                        If Field = "Offset Time" Then OffsetTimeCol = SubTotal
                        If Field = "Time Of Day" Then TimeOfDayCol = SubTotal
                        If Field = "Day Of Week" Then DayOfWeekCol = SubTotal
                        If Field = "Day Of Month" Then DayOfMonthCol = SubTotal
                        If Field = "Tag For Execution" Then TagForExecutionCol = SubTotal
                        If Field = "Filter Type" Then FilterTypeCol = SubTotal
                        If Field = "Filter Field" Then FilterFieldCol = SubTotal
                        If Field = "Filter Char" Then FilterCharCol = SubTotal
                        If Field = "Custom Time" Then CustomTimeCol = SubTotal
                        If Field = "Email Enable" Then EmailEnableCol = SubTotal
                        If Field = "Email Without Generating Report" Then EmailWithoutGeneratingReportCol = SubTotal
                        If Field = "Email From" Then EmailFromCol = SubTotal
                        If Field = "Email To" Then EmailToCol = SubTotal
                        If Field = "Use Tag Value For EMail To Address" Then UseTagValueForEMailToAddressCol = SubTotal
                        If Field = "Tag For EMail To Address" Then TagForEMailToAddressCol = SubTotal
                        If Field = "Email Subject" Then EmailSubjectCol = SubTotal
                        If Field = "Email Subject Append File Name" Then EmailSubjectAppendFileNameCol = SubTotal
                        If Field = "Email Subject Append Date Time" Or Field = " Email Subject Append Date Time" Then EmailSubjectAppendDateTimeCol = SubTotal
                        If Field = "Email Subject Append Date Time Format" Then EmailSubjectAppendDateTimeFormatCol = SubTotal
                        If Field = "Email Body" Then EmailBodyCol = SubTotal
                        If Field = "Email Body Append File Name" Then EmailBodyAppendFileNameCol = SubTotal
                        If Field = "Email Body Append Date Time" Then EmailBodyAppendDateTimeCol = SubTotal
                        If Field = "Email Body Append Date Time Format" Then EmailBodyAppendDateTimeFormatCol = SubTotal
                        If Field = "Email Smtp Server" Then EmailSmtpServerCol = SubTotal
                        If Field = "Printer Name To Use" Then PrinterNameToUseCol = SubTotal
                        If Field = "Printer Use Custom Size" Then PrinterUseCustomSizeCol = SubTotal
                        If Field = "Printer Custom Height" Then PrinterCustomHeightCol = SubTotal
                        If Field = "Printer Custom Width" Then PrinterCustomWidthCol = SubTotal
                        ' The names from here through the TLS and CC columns use the spelling
                        ' "EMail", while those above use "Email". Because matching is exact, a
                        ' header cell "Email Use Credentials" or "Email SSL" is ignored as
                        ' unrecognised.
                        If Field = "EMail Use Credentials" Then EmailUseCredentialsCol = SubTotal
                        If Field = "EMail Outgoing Port Number" Then EMailOutgoingPortNumberCol = SubTotal
                        If Field = "EMail Username" Then EMailUsernameCol = SubTotal
                        If Field = "EMail Password" Then EMailPasswordCol = SubTotal
                        ' Both spellings map to the same column, and whichever comes later in the
                        ' header wins.
                        If Field = "EMailPassword" Then EMailPasswordCol = SubTotal
                        If Field = "Query String" Then QueryStringCol = SubTotal
                        If Field = "Use Tag Value For Query String" Then UseTagValueForQueryStringCol = SubTotal
                        If Field = "Tag For Query String" Then TagForQueryStringCol = SubTotal
                        ' This name must match exactly, including "DataSource" and "QueryString"
                        ' written without inner spaces.
                        If Field = "Override Entire DataSource With QueryString" Then OverrideEntireDataSourceWithQueryStringCol = SubTotal
                        If Field = "Use Tag Value For Confirmation" Then UseTagValueForConfirmationCol = SubTotal
                        If Field = "Tag For Confirmation" Then TagForConfirmationCol = SubTotal
                        If Field = "Use Tag Value For Errors" Then UseTagValueForErrorsCol = SubTotal
                        If Field = "Tag For Errors" Then TagForErrorsCol = SubTotal
                        If Field = "EMail CC Address" Then EMailCCAddressCol = SubTotal
                        If Field = "EMail SSL" Then EMailSSLCol = SubTotal
                        If Field = "EMail SSL3" Then EmailSSL3Col = SubTotal
                        If Field = "EMail TLS" Then EmailTLSCol = SubTotal
                        If Field = "EMail TLS11" Then EmailTLS11Col = SubTotal
                        If Field = "EMail TLS12" Then EmailTLS12Col = SubTotal
                        If Field = "Alternate Mail Connection" Then AlternateMailConnectionCol = SubTotal
                    Next
                    '
                    If ReportNameCol < 0 Then
                        ' Without a Report Name column no row can be matched to a report, so the
                        ' whole import stops here before any report is added or changed.
                        RetStrings(0) = "Error"
                        ' This Error result carries no counts, unlike the end-of-run messages,
                        ' because it returns before the counts text is built.
                        RetStrings(1) = "No Reports were imported.  Report Name column is required"
                        ' Assigning to the function name sets the return value, and Exit Function
                        ' returns it at once, so no remaining element of ReportStrings is looked
                        ' at.
                        localCSVImportReports = RetStrings
                        Exit Function
                    Else 'setup the array of columns to add/Update
                        ' From here on, each recognised column gets the next slot in
                        ' ReportParamValues, and ReportColumns gets the parameter name at the same
                        ' position. The two must stay aligned because they are passed side by side
                        ' to SecureSetReport_Parameter_Values. Slot order follows this block, not
                        ' the order of the header.
                        If ReportNameCol > -1 Then
                            ' Example: for the header "Report Name,Notes,Output Type",
                            ' ReportColumns becomes Name and OutputType, ReportNameIdx is 0 and
                            ' OutputTypeIdx is 1, and ReportParamValues ends with two slots. Notes
                            ' only adds to HeaderCount, which is 3.
                            ReportColumns.Add("Name")
                            ' ReDim without Preserve is enough here because no values are stored
                            ' until data rows are read. ReDim takes an upper bound, so after the
                            ' last block the array holds ReportArrayCounter elements.
                            ReDim ReportParamValues(ReportArrayCounter)
                            ' ReportArrayCounter is the next free slot. After the whole block it
                            ' equals ReportColumns.Count and the element count of
                            ' ReportParamValues.
                            ReportNameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If XMLFileCol > -1 Then
                            ' The strings added to ReportColumns are the parameter names passed
                            ' on, not the header names, so the "XML File" column is sent as
                            ' XMLFile.
                            ReportColumns.Add("XMLFile")
                            ReDim ReportParamValues(ReportArrayCounter)
                            XMLFileIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If XMLReportCol > -1 Then
                            ReportColumns.Add("XMLReport")
                            ReDim ReportParamValues(ReportArrayCounter)
                            XMLReportIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If OutputTypeCol > -1 Then
                            ReportColumns.Add("OutputType")
                            ReDim ReportParamValues(ReportArrayCounter)
                            OutputTypeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If ImageTypeCol > -1 Then
                            ReportColumns.Add("ImageType")
                            ReDim ReportParamValues(ReportArrayCounter)
                            ImageTypeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If ExcelTypeCol > -1 Then
                            ReportColumns.Add("ExcelType")
                            ReDim ReportParamValues(ReportArrayCounter)
                            ExcelTypeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If OutputPathCol > -1 Then
                            ReportColumns.Add("OutputPath")
                            ReDim ReportParamValues(ReportArrayCounter)
                            OutputPathIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        ' The append flags take their slots before the output-path tag columns
                        ' here, though the values are filled in a different order later. Only the
                        ' Idx decides where a value lands, so the order of this block sets nothing
                        ' but the positions in the arrays passed on.
                        If AppendDateToFileNameCol > -1 Then
                            ReportColumns.Add("AppendDateToFileName")
                            ReDim ReportParamValues(ReportArrayCounter)
                            AppendDateToFileNameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If AppendHourToFileNameCol > -1 Then
                            ReportColumns.Add("AppendHourToFileName")
                            ReDim ReportParamValues(ReportArrayCounter)
                            AppendHourToFileNameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If AppendMinuteToFileNameCol > -1 Then
                            ReportColumns.Add("AppendMinuteToFileName")
                            ReDim ReportParamValues(ReportArrayCounter)
                            AppendMinuteToFileNameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If UseTagValueForOutputPathCol > -1 Then
                            ReportColumns.Add("UseTagValueForOutputPath")
                            ReDim ReportParamValues(ReportArrayCounter)
                            UseTagValueForOutputPathIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TagForOutputPathCol > -1 Then
                            ReportColumns.Add("TagForOutputPath")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TagForOutputPathIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If ExecutionTypeCol > -1 Then
                            ReportColumns.Add("ExecutionType")
                            ReDim ReportParamValues(ReportArrayCounter)
                            ExecutionTypeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If ExecutionRateCol > -1 Then
                            ReportColumns.Add("ExecutionRate")
                            ReDim ReportParamValues(ReportArrayCounter)
                            ExecutionRateIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If OffsetTimeCol > -1 Then
                            ReportColumns.Add("OffsetTime")
                            ReDim ReportParamValues(ReportArrayCounter)
                            OffsetTimeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TimeOfDayCol > -1 Then
                            ReportColumns.Add("TimeOfDay")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TimeOfDayIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If DayOfWeekCol > -1 Then
                            ReportColumns.Add("DayOfWeek")
                            ReDim ReportParamValues(ReportArrayCounter)
                            DayOfWeekIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If DayOfMonthCol > -1 Then
                            ReportColumns.Add("DayOfMonth")
                            ReDim ReportParamValues(ReportArrayCounter)
                            DayOfMonthIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TagForExecutionCol > -1 Then
                            ReportColumns.Add("TagForExecution")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TagForExecutionIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If FilterTypeCol > -1 Then
                            ReportColumns.Add("FilterType")
                            ReDim ReportParamValues(ReportArrayCounter)
                            FilterTypeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If FilterFieldCol > -1 Then
                            ReportColumns.Add("FilterField")
                            ReDim ReportParamValues(ReportArrayCounter)
                            FilterFieldIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If CustomTimeCol > -1 Then
                            ReportColumns.Add("CustomTime")
                            ReDim ReportParamValues(ReportArrayCounter)
                            CustomTimeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If FilterCharCol > -1 Then
                            ReportColumns.Add("FilterChar")
                            ReDim ReportParamValues(ReportArrayCounter)
                            FilterCharIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailEnableCol > -1 Then
                            ReportColumns.Add("EmailEnable")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailEnableIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailWithoutGeneratingReportCol > -1 Then
                            ReportColumns.Add("EmailWithoutGeneratingReport")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailWithoutGeneratingReportIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailFromCol > -1 Then
                            ReportColumns.Add("EmailFrom")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailFromIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailToCol > -1 Then
                            ReportColumns.Add("EmailTo")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailToIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If UseTagValueForEMailToAddressCol > -1 Then
                            ReportColumns.Add("UseTagValueForEMailToAddress")
                            ReDim ReportParamValues(ReportArrayCounter)
                            UseTagValueForEMailToAddressIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TagForEMailToAddressCol > -1 Then
                            ReportColumns.Add("TagForEMailToAddress")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TagForEMailToAddressIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailSubjectCol > -1 Then
                            ReportColumns.Add("EmailSubject")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailSubjectIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailSubjectAppendFileNameCol > -1 Then
                            ReportColumns.Add("EmailSubjectAppendFileName")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailSubjectAppendFileNameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailSubjectAppendDateTimeCol > -1 Then
                            ReportColumns.Add("EmailSubjectAppendDateTime")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailSubjectAppendDateTimeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailSubjectAppendDateTimeFormatCol > -1 Then
                            ReportColumns.Add("EmailSubjectAppendDateTimeFormat")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailSubjectAppendDateTimeFormatIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailBodyCol > -1 Then
                            ReportColumns.Add("EmailBody")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailBodyIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailBodyAppendFileNameCol > -1 Then
                            ReportColumns.Add("EmailBodyAppendFileName")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailBodyAppendFileNameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailBodyAppendDateTimeCol > -1 Then
                            ReportColumns.Add("EmailBodyAppendDateTime")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailBodyAppendDateTimeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailBodyAppendDateTimeFormatCol > -1 Then
                            ReportColumns.Add("EmailBodyAppendDateTimeFormat")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailBodyAppendDateTimeFormatIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailSmtpServerCol > -1 Then
                            ReportColumns.Add("EmailSmtpServer")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailSmtpServerIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If PrinterNameToUseCol > -1 Then
                            ReportColumns.Add("PrinterNameToUse")
                            ReDim ReportParamValues(ReportArrayCounter)
                            PrinterNameToUseIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailUseCredentialsCol > -1 Then
                            ReportColumns.Add("EMailUseCredentials")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailUseCredentialsIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EMailOutgoingPortNumberCol > -1 Then
                            ReportColumns.Add("EMailOutgoingPortNumber")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EMailOutgoingPortNumberIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EMailUsernameCol > -1 Then
                            ReportColumns.Add("EMailUsername")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EMailUsernameIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EMailPasswordCol > -1 Then
                            ' The parameter name EMailPassword is sent whichever of the two header
                            ' spellings set EMailPasswordCol.
                            ReportColumns.Add("EMailPassword")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EMailPasswordIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If PrinterUseCustomSizeCol > -1 Then
                            ReportColumns.Add("PrinterUseCustomSize")
                            ReDim ReportParamValues(ReportArrayCounter)
                            PrinterUseCustomSizeIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If PrinterCustomHeightCol > -1 Then
                            ReportColumns.Add("PrinterCustomHeight")
                            ReDim ReportParamValues(ReportArrayCounter)
                            PrinterCustomHeightIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If PrinterCustomWidthCol > -1 Then
                            ReportColumns.Add("PrinterCustomWidth")
                            ReDim ReportParamValues(ReportArrayCounter)
                            PrinterCustomWidthIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If QueryStringCol > -1 Then
                            ReportColumns.Add("QueryString")
                            ReDim ReportParamValues(ReportArrayCounter)
                            QueryStringIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If UseTagValueForQueryStringCol > -1 Then
                            ReportColumns.Add("UseTagValueForQueryString")
                            ReDim ReportParamValues(ReportArrayCounter)
                            UseTagValueForQueryStringIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TagForQueryStringCol > -1 Then
                            ReportColumns.Add("TagForQueryString")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TagForQueryStringIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If OverrideEntireDataSourceWithQueryStringCol > -1 Then
                            ' The header "Override Entire DataSource With QueryString" is sent
                            ' under the shorter parameter name OverrideWithQueryString.
                            ReportColumns.Add("OverrideWithQueryString")
                            ReDim ReportParamValues(ReportArrayCounter)
                            OverrideEntireDataSourceWithQueryStringIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If UseTagValueForConfirmationCol > -1 Then
                            ReportColumns.Add("UseTagValueForConfirmation")
                            ReDim ReportParamValues(ReportArrayCounter)
                            UseTagValueForConfirmationIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TagForConfirmationCol > -1 Then
                            ReportColumns.Add("TagForConfirmation")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TagForConfirmationIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If UseTagValueForErrorsCol > -1 Then
                            ReportColumns.Add("UseTagValueForErrors")
                            ReDim ReportParamValues(ReportArrayCounter)
                            UseTagValueForErrorsIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If TagForErrorsCol > -1 Then
                            ReportColumns.Add("TagForErrors")
                            ReDim ReportParamValues(ReportArrayCounter)
                            TagForErrorsIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EMailCCAddressCol > -1 Then
                            ReportColumns.Add("EMailCCAddress")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EMailCCAddressIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EMailSSLCol > -1 Then
                            ReportColumns.Add("EMailSSL")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EMailSSLIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailSSL3Col > -1 Then
                            ReportColumns.Add("EmailSSL3")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailSSL3Idx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailTLSCol > -1 Then
                            ReportColumns.Add("EmailTLS")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailTLSIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailTLS11Col > -1 Then
                            ReportColumns.Add("EmailTLS11")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailTLS11Idx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If EmailTLS12Col > -1 Then
                            ReportColumns.Add("EmailTLS12")
                            ReDim ReportParamValues(ReportArrayCounter)
                            EmailTLS12Idx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                        If AlternateMailConnectionCol > -1 Then
                            ReportColumns.Add("AlternateMailConnection")
                            ReDim ReportParamValues(ReportArrayCounter)
                            AlternateMailConnectionIdx = ReportArrayCounter
                            ReportArrayCounter += 1
                        End If
                    End If
                Else 'parse the rows
                    'pull out the fields
                    ReDim RowFields(-1)
                    ' Data rows are split by hand rather than with Split, so a field that follows
                    ' a separator can be wrapped in double quotes and contain the separator. The
                    ' header row gets no such handling.
                    NumColumns = RowStr.Length
                    ' Field starts empty for each row and is cleared each time a field is stored.
                    Field = ""
                    If NumColumns > 0 Then
                        ' RowNum is also moved forward inside the body when a quoted field is
                        ' read, and the For statement then steps on from the moved position.
                        For RowNum = 0 To NumColumns - 1
                            ' The row's character is compared with the one-character Separator, so
                            ' only that exact character ends a field.
                            If RowStr(RowNum) = Separator Then
                                ' Grows RowFields by one, using its current length as the new
                                ' upper bound; a two-element array becomes three, with the new
                                ' field at index 2. Preserve keeps the fields already stored.
                                ReDim Preserve RowFields(RowFields.GetLength(0))
                                ' Stored fields are trimmed, so "a , b" yields "a" and "b"; inside
                                ' a quoted field, spaces are kept except at its ends.
                                RowFields(RowFields.GetLength(0) - 1) = Field.Trim
                                ' The quoted scan below appends straight into Field, so it relies
                                ' on Field being empty at this point.
                                Field = ""
                                '
                                If RowNum + 2 < NumColumns AndAlso RowStr(RowNum + 1) = ChrW(&H22) Then 'dealing with a double quote
                                    ' Skips the separator and the opening quote, so the scan
                                    ' starts at the first character inside the quotes.
                                    RowNum += 2
                                    ' StrLength counts the quote characters seen in this field,
                                    ' starting at 1 for the opening quote. It is a quote count,
                                    ' not a character length.
                                    Dim StrLength As Integer = 1
                                    ' The quoted scan begins only when the quote after a separator
                                    ' is followed by at least one more character. For the row a,"
                                    ' the test fails, the plain path drops the lone quote at the
                                    ' end and adds no last field, so the row has one field. The
                                    ' row a,"" instead gives two: a and an empty string.
                                    ' LastDouble records that the previous character was the first
                                    ' of a doubled quote, so the next one is skipped.
                                    Dim LastDouble As Boolean = False
                                    ' EndNum is declared outside the For so that its value after
                                    ' the loop shows whether the scan reached the row end.
                                    Dim EndNum As Integer
                                    For EndNum = RowNum To NumColumns - 1
                                        If RowStr(EndNum) = ChrW(&H22) Then
                                            StrLength += 1
                                            ' A quote that is the last character of the row closes
                                            ' the field, whatever the quote count.
                                            If EndNum = NumColumns - 1 Then
                                                ' The closing quote itself is not added to Field,
                                                ' because the field is stored before the append step
                                                ' below.
                                                ReDim Preserve RowFields(RowFields.GetLength(0))
                                                RowFields(RowFields.GetLength(0) - 1) = Field.Trim
                                                Field = ""
                                                ' Setting RowNum to the last index ends the outer
                                                ' loop on its next step. Field is then empty and the
                                                ' row ends in a quote rather than the separator, so
                                                ' no extra field is added afterwards.
                                                RowNum = EndNum
                                                Exit For
                                            ElseIf RowStr(EndNum + 1) = Separator And StrLength Mod 2 = 0 Then
                                                ReDim Preserve RowFields(RowFields.GetLength(0))
                                                RowFields(RowFields.GetLength(0) - 1) = Field.Trim
                                                Field = ""
                                                ' RowNum is left on the separator that follows the
                                                ' closing quote, and the outer Next moves past it.
                                                ' That separator is therefore consumed here, without
                                                ' the usual check for an opening quote after it.
                                                RowNum = EndNum + 1
                                                Exit For
                                            End If
                                        End If
                                        ' A doubled quote inside a quoted field is kept as one
                                        ' quote: the first is appended and the second skipped.
                                        ' Example: the field "say ""hi"", ok" yields say "hi", ok.
                                        If LastDouble = True Then
                                            LastDouble = False
                                            Continue For
                                        Else
                                            ' Every character inside the quotes is appended,
                                            ' separators included. Only the closing quote and the
                                            ' second quote of each doubled pair are left out, so a
                                            ' lone inner quote, as in "a"b", is kept.
                                            Field &= RowStr(EndNum)
                                            ' RowStr(EndNum + 1) cannot run past the row here: a
                                            ' quote in the last position has already left the loop
                                            ' above, and AndAlso skips the look-ahead for any
                                            ' other character.
                                            If RowStr(EndNum) = ChrW(&H22) AndAlso RowStr(EndNum + 1) = ChrW(&H22) Then
                                                LastDouble = True
                                            End If
                                        End If
                                    Next
                                    ' When the scan reaches the row end with no closing quote,
                                    ' EndNum equals NumColumns and RowNum is moved to the last
                                    ' index; the collected text then becomes the last field. For
                                    ' a,"b,c the fields are a and b,c, because separators after
                                    ' the opening quote are kept as text.
                                    If EndNum >= NumColumns - 1 Then RowNum = NumColumns - 1
                                End If
                            Else
                                ' Outside a quoted scan, a quote next to a separator or at either
                                ' end of the row is dropped as a delimiter, and any other quote is
                                ' kept as written. The first field of a row, and a field directly
                                ' after a quoted one, only get this handling, so neither can
                                ' contain the separator.
                                If RowNum > 0 And RowNum < NumColumns - 1 Then
                                    ' Example: in ab,c"d,e the quote sits between c and d with no
                                    ' separator beside it, so it is kept and the second field
                                    ' reads c"d.
                                    If Not ((RowStr(RowNum - 1) = Separator Or RowStr(RowNum + 1) = Separator) And RowStr(RowNum) = ChrW(&H22)) Then
                                        Field &= RowStr(RowNum)
                                    End If
                                Else
                                    ' Positions 0 and the last index lack a neighbour on one side,
                                    ' and at these positions any quote is dropped. With "abc",x
                                    ' the opening quote goes here and the closing one goes by the
                                    ' rule above, leaving abc as the first field.
                                    If Not RowStr(RowNum) = ChrW(&H22) Then
                                        Field &= RowStr(RowNum)
                                    End If
                                End If
                            End If
                        Next
                        ' The last field is added if it is non-empty or if the row ends in the
                        ' separator, which gives an empty last field. A blank row yields no fields
                        ' and is reported as an error row.
                        If Field.Length > 0 OrElse RowStr(NumColumns - 1) = Separator Then
                            ' Example: a,b, ends in the separator, so a third, empty field is
                            ' added and the row has three fields, while a,b gives two.
                            ReDim Preserve RowFields(RowFields.GetLength(0))
                            RowFields(RowFields.GetLength(0) - 1) = Field.Trim
                            Field = ""
                        End If
                    End If
                    '
                    RowCount += 1
                    ' Each data row must split into exactly as many fields as the header, counting
                    ' header columns this import does not recognise. A row that doesn't is listed
                    ' by its data-row number and skipped, and the import carries on with the next
                    ' row.
                    If RowFields.GetLength(0) <> HeaderCount Then
                        ' A row is listed at most once, because each of the three failure checks
                        ' ends that row's processing. Count mismatches, rows whose report can't be
                        ' created and number failures all land in this one list.
                        If ErrorVal = "" Then
                            ErrorVal &= RowCount.ToString
                        Else
                            ErrorVal &= ", " + RowCount.ToString
                        End If
                    Else
                        ' The Report Name column always exists here, because the header check
                        ' requires it and rows with the wrong field count were skipped.
                        ReportName = RowFields(ReportNameCol)
                        ' Both are cleared for each row, so nothing from the previous row's lookup
                        ' carries over.
                        Report = Nothing
                        ExistingReport = False
                        ' A lookup that throws is treated the same as a report that does not
                        ' exist, so the row goes on to create it.
                        Try
                            ' The lookup uses the trimmed Report Name field as it stands. An empty
                            ' name is looked up too and, if not found, handed to SecureAddReport
                            ' in the same form.
                            Report = Reports.GetReport(ReportName)
                        Catch ex As Exception
                            Report = Nothing
                        End Try
                        If Report Is Nothing Then
                            ' The report is created by name only and then looked up again. If it
                            ' still can't be found, the row is reported as failed and no values
                            ' are set.
                            SecureAddReport("", "", ReportName, CheckInstanceGUID, True)
                            ' Neither the add call above nor this lookup sits in a Try, so an
                            ' exception from either leaves this function at once, and rows already
                            ' applied stay applied.
                            Report = Reports.GetReport(ReportName)
                            If Not Report Is Nothing Then
                                ' Example: two rows naming the same new report count once as
                                ' added, for the first row, and once as updated, for the second
                                ' row, which finds the report. The values of the second row are
                                ' the ones left.
                                AddedCount += 1
                                ' ExistingReport is set True for a report this row has just
                                ' created, so the update count below does not count it again. Rows
                                ' for reports that were already there count only as updates.
                                ExistingReport = True
                            End If
                        End If
                        If Report Is Nothing Then
                            If ErrorVal = "" Then
                                ErrorVal &= RowCount.ToString
                            Else
                                ErrorVal &= ", " + RowCount.ToString
                            End If
                        Else
                            '
                            If ReportNameIdx > -1 Then
                                ' The Name slot receives the same trimmed text that was used to
                                ' find or create the report.
                                ReportParamValues(ReportNameIdx) = RowFields(ReportNameCol)
                            End If
                            If XMLFileIdx > -1 Then
                                ReportParamValues(XMLFileIdx) = RowFields(XMLFileCol)
                            End If
                            If XMLReportIdx > -1 Then
                                ReportParamValues(XMLReportIdx) = RowFields(XMLReportCol)
                            End If
                            If OutputTypeIdx > -1 Then
                                ' Output types are matched exactly and case-sensitively. Any other
                                ' value, including an empty field, becomes HTML. "TIF" and "TIFF"
                                ' map to different members.
                                Select Case RowFields(OutputTypeCol)
                                    ' Example: "Excel" selects OutputTypes.Excel, while "excel" or
                                    ' "EXCEL" falls to Case Else and becomes HTML.
                                    Case "HTML_Paged" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Classic_HTML_Paged
                                    Case "HTML_Drilldown" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Classic_HTML_Drilldown
                                    Case "HTML_Plain" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Classic_HTML_Plain
                                    Case "PDF_SystemFonts" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Classic_PDF_SystemFonts
                                    Case "PDF_EmbeddedFonts" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts
                                    Case "RTF" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.RTF
                                    Case "Excel" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Excel
                                    Case "TIF" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Classic_TIF
                                    Case "Text" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Text
                                    Case "Printer" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Printer
                                    Case "HTML" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.HTML
                                    Case "PDF" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.PDF
                                    Case "Images" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Images
                                    Case "XML" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.XML
                                    Case "Word" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.Word
                                    Case "TIFF" : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.TIFF
                                    ' Fields were trimmed when stored, so a cell written " PDF "
                                    ' still matches "PDF" rather than falling here.
                                    Case Else : ReportParamValues(OutputTypeIdx) = ClassReport.OutputTypes.HTML
                                End Select
                            End If
                            '
                            If ImageTypeIdx > -1 Then
                                ' The value is upper-cased first, so these names match in any
                                ' case. Anything else becomes PNG.
                                Select Case RowFields(ImageTypeCol).ToUpper
                                    ' Only "JPEG" is recognised for JPEG images; "jpg" upper-cases
                                    ' to "JPG", matches no case and becomes PNG.
                                    Case "BMP" : ReportParamValues(ImageTypeIdx) = ImageTypes.BMP
                                    Case "EMF" : ReportParamValues(ImageTypeIdx) = ImageTypes.EMF
                                    Case "GIF" : ReportParamValues(ImageTypeIdx) = ImageTypes.GIF
                                    Case "JPEG" : ReportParamValues(ImageTypeIdx) = ImageTypes.JPEG
                                    Case "PNG" : ReportParamValues(ImageTypeIdx) = ImageTypes.PNG
                                    Case "TIFF" : ReportParamValues(ImageTypeIdx) = ImageTypes.TIFF
                                    Case "XML" : ReportParamValues(ImageTypeIdx) = ImageTypes.XML
                                    Case Else : ReportParamValues(ImageTypeIdx) = ImageTypes.PNG
                                End Select
                            End If
                            '
                            If ExcelTypeIdx > -1 Then
                                ' Anything other than XLS or XLSX, in any case, becomes XLS.
                                Select Case RowFields(ExcelTypeCol).ToUpper
                                    Case "XLS" : ReportParamValues(ExcelTypeIdx) = ClassReport.ExcelTypes.XLS
                                    Case "XLSX" : ReportParamValues(ExcelTypeIdx) = ClassReport.ExcelTypes.XLSX
                                    Case Else : ReportParamValues(ExcelTypeIdx) = ClassReport.ExcelTypes.XLS
                                End Select
                            End If
                            '
                            If OutputPathIdx > -1 Then
                                ' The output path and its tag columns are passed on as trimmed
                                ' text, with no path check here.
                                ReportParamValues(OutputPathIdx) = RowFields(OutputPathCol)
                            End If
                            If UseTagValueForOutputPathIdx > -1 Then
                                ReportParamValues(UseTagValueForOutputPathIdx) = RowFields(UseTagValueForOutputPathCol)
                            End If
                            If TagForOutputPathIdx > -1 Then
                                ReportParamValues(TagForOutputPathIdx) = RowFields(TagForOutputPathCol)
                            End If
                            '
                            If AppendDateToFileNameIdx > -1 Then
                                ' The append flags are sent as the trimmed text written in the
                                ' cell, such as "True" or "1", without conversion here.
                                ReportParamValues(AppendDateToFileNameIdx) = RowFields(AppendDateToFileNameCol)
                            End If
                            If AppendHourToFileNameIdx > -1 Then
                                ReportParamValues(AppendHourToFileNameIdx) = RowFields(AppendHourToFileNameCol)
                            End If
                            If AppendMinuteToFileNameIdx > -1 Then
                                ReportParamValues(AppendMinuteToFileNameIdx) = RowFields(AppendMinuteToFileNameCol)
                            End If
                            '
                            If ExecutionTypeIdx > -1 Then
                                ' Matched exactly and case-sensitively; unknown or empty values
                                ' become None.
                                Select Case RowFields(ExecutionTypeCol)
                                    ' Example: "Daily" gives Daily, but "daily" or "Once" gives
                                    ' None.
                                    Case "None" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.None
                                    Case "EventTag" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.EventTag
                                    Case "Continuous" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.Continuous
                                    Case "Hourly" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.Hourly
                                    Case "Daily" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.Daily
                                    Case "Weekly" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.Weekly
                                    Case "Monthly" : ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.Monthly
                                    Case Else
                                        ReportParamValues(ExecutionTypeIdx) = ClassReport.ExecutionTypes.None
                                End Select
                            End If
                            ' NumberError is declared inside the block for this row, so each row
                            ' starts with it False.
                            Dim NumberError As Boolean = False
                            Try
                                If ExecutionRateIdx > -1 Then
                                    ' Convert.ToInt32 throws on an empty or non-numeric value; the
                                    ' row is then listed as an error row and no values are set for
                                    ' it. The same holds for Offset Time below.
                                    ReportParamValues(ExecutionRateIdx) = System.Convert.ToInt32(RowFields(ExecutionRateCol))
                                End If
                                If OffsetTimeIdx > -1 Then
                                    ReportParamValues(OffsetTimeIdx) = System.Convert.ToInt32(RowFields(OffsetTimeCol))
                                End If
                            Catch ex As Exception
                                ' The Catch also covers values outside the Int32 range, such as
                                ' 3000000000. A failing Execution Rate also skips the Offset Time
                                ' conversion, because the Try ends at the first exception.
                                NumberError = True
                            End Try
                            If TimeOfDayIdx > -1 Then
                                Dim TempSpan As TimeSpan
                                Try
                                    ' Time Of Day is read as h, h:m or h:m:s, with missing parts
                                    ' taken as 0; for example, "7:30" gives 07:30:00. Parts are
                                    ' not range-checked, so "25:90" gives 1.02:30:00. A part that
                                    ' isn't a whole number, including an empty field, makes the
                                    ' whole value midnight instead of failing the row.
                                    Dim TempArray() As String = RowFields(TimeOfDayCol).Split(":")
                                    ' Only the first three parts are read, so "1:2:3:4" gives
                                    ' 01:02:03. Convert.ToInt32 accepts surrounding spaces and a
                                    ' sign, so " 7 : 30 " gives 07:30:00, and "-1" gives a
                                    ' negative span of one hour.
                                    Dim h As Integer = 0
                                    Dim m As Integer = 0
                                    Dim s As Integer = 0
                                    If TempArray.GetLength(0) > 0 Then h = System.Convert.ToInt32(TempArray(0))
                                    If TempArray.GetLength(0) > 1 Then m = System.Convert.ToInt32(TempArray(1))
                                    If TempArray.GetLength(0) > 2 Then s = System.Convert.ToInt32(TempArray(2))
                                    TempSpan = TimeSpan.FromHours(h)
                                    TempSpan = TempSpan.Add(TimeSpan.FromMinutes(m))
                                    TempSpan = TempSpan.Add(TimeSpan.FromSeconds(s))
                                Catch ex As Exception
                                    TempSpan = TimeSpan.FromHours(0)
                                End Try
                                ' Time Of Day is sent as a TimeSpan, while most other slots hold
                                ' text or enum members; the value type in each slot depends on its
                                ' column.
                                ReportParamValues(TimeOfDayIdx) = TempSpan
                            End If
                            If DayOfWeekIdx > -1 Then
                                ' Full English day names, matched case-sensitively; anything else
                                ' becomes Monday.
                                Select Case RowFields(DayOfWeekCol)
                                    Case "Monday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Monday
                                    Case "Tuesday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Tuesday
                                    Case "Wednesday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Wednesday
                                    Case "Thursday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Thursday
                                    Case "Friday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Friday
                                    Case "Saturday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Saturday
                                    Case "Sunday" : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Sunday
                                    Case Else : ReportParamValues(DayOfWeekIdx) = DayOfWeekTypes.Monday
                                End Select
                            End If
                            If DayOfMonthIdx > -1 Then
                                ' Day Of Month is passed on as the raw text, unlike the rate and
                                ' offset, which are converted to integers above.
                                ReportParamValues(DayOfMonthIdx) = RowFields(DayOfMonthCol)
                            End If
                            '
                            If TagForExecutionIdx > -1 Then
                                ReportParamValues(TagForExecutionIdx) = RowFields(TagForExecutionCol)
                            End If
                            '
                            If FilterTypeIdx > -1 Then
                                ' Filter types are matched exactly and case-sensitively, and
                                ' anything else, including an empty cell, becomes None. For
                                ' example, "PreviousDay" is recognised but "Previous Day" is not.
                                Select Case RowFields(FilterTypeCol)
                                    Case "None" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.None
                                    Case "PreviousHour" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.PreviousHour
                                    Case "CurrentHour" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.CurrentHour
                                    Case "PreviousDay" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.PreviousDay
                                    Case "CurrentDay" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.CurrentDay
                                    Case "PreviousWeek" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.PreviousWeek
                                    Case "CurrentWeek" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.CurrentWeek
                                    Case "PreviousMonth" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.PreviousMonth
                                    Case "CurrentMonth" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.CurrentMonth
                                    Case "PreviousYear" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.PreviousYear
                                    Case "CurrentYear" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.CurrentYear
                                    Case "Custom" : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.Custom
                                    Case Else : ReportParamValues(FilterTypeIdx) = ClassReport.FilterTypes.None
                                End Select
                            End If
                            '
                            If FilterFieldIdx > -1 Then
                                ' Filter Field, Filter Char and Custom Time are passed as trimmed
                                ' text; unlike Time Of Day, Custom Time is not parsed here.
                                ReportParamValues(FilterFieldIdx) = RowFields(FilterFieldCol)
                            End If
                            If FilterCharIdx > -1 Then
                                ReportParamValues(FilterCharIdx) = RowFields(FilterCharCol)
                            End If
                            If CustomTimeIdx > -1 Then
                                ReportParamValues(CustomTimeIdx) = RowFields(CustomTimeCol)
                            End If
                            '
                            If EmailEnableIdx > -1 Then
                                ' The enable, flag and address columns from here on are passed as
                                ' the trimmed text of the field, with no conversion or validation
                                ' here.
                                ReportParamValues(EmailEnableIdx) = RowFields(EmailEnableCol)
                            End If
                            If EmailWithoutGeneratingReportIdx > -1 Then
                                ReportParamValues(EmailWithoutGeneratingReportIdx) = RowFields(EmailWithoutGeneratingReportCol)
                            End If
                            If EmailFromIdx > -1 Then
                                ReportParamValues(EmailFromIdx) = RowFields(EmailFromCol)
                            End If
                            If EmailToIdx > -1 Then
                                ReportParamValues(EmailToIdx) = RowFields(EmailToCol)
                            End If
                            '
                            If EMailCCAddressIdx > -1 Then
                                ReportParamValues(EMailCCAddressIdx) = RowFields(EMailCCAddressCol)
                            End If
                            If EMailSSLIdx > -1 Then
                                ReportParamValues(EMailSSLIdx) = RowFields(EMailSSLCol)
                            End If
                            If EmailSSL3Idx > -1 Then
                                ReportParamValues(EmailSSL3Idx) = RowFields(EmailSSL3Col)
                            End If
                            If EmailTLSIdx > -1 Then
                                ReportParamValues(EmailTLSIdx) = RowFields(EmailTLSCol)
                            End If
                            If EmailTLS11Idx > -1 Then
                                ReportParamValues(EmailTLS11Idx) = RowFields(EmailTLS11Col)
                            End If
                            If EmailTLS12Idx > -1 Then
                                ReportParamValues(EmailTLS12Idx) = RowFields(EmailTLS12Col)
                            End If
                            If AlternateMailConnectionIdx > -1 Then
                                ReportParamValues(AlternateMailConnectionIdx) = RowFields(AlternateMailConnectionCol)
                            End If
                            If UseTagValueForEMailToAddressIdx > -1 Then
                                ReportParamValues(UseTagValueForEMailToAddressIdx) = RowFields(UseTagValueForEMailToAddressCol)
                            End If
                            If TagForEMailToAddressIdx > -1 Then
                                ReportParamValues(TagForEMailToAddressIdx) = RowFields(TagForEMailToAddressCol)
                            End If
                            If EmailSubjectIdx > -1 Then
                                ReportParamValues(EmailSubjectIdx) = RowFields(EmailSubjectCol)
                            End If
                            If EmailSubjectAppendFileNameIdx > -1 Then
                                ReportParamValues(EmailSubjectAppendFileNameIdx) = RowFields(EmailSubjectAppendFileNameCol)
                            End If
                            If EmailSubjectAppendDateTimeIdx > -1 Then
                                ReportParamValues(EmailSubjectAppendDateTimeIdx) = RowFields(EmailSubjectAppendDateTimeCol)
                            End If
                            If EmailSubjectAppendDateTimeFormatIdx > -1 Then
                                ReportParamValues(EmailSubjectAppendDateTimeFormatIdx) = RowFields(EmailSubjectAppendDateTimeFormatCol)
                            End If
                            If EmailBodyIdx > -1 Then
                                ReportParamValues(EmailBodyIdx) = RowFields(EmailBodyCol)
                            End If
                            If EmailBodyAppendFileNameIdx > -1 Then
                                ReportParamValues(EmailBodyAppendFileNameIdx) = RowFields(EmailBodyAppendFileNameCol)
                            End If
                            If EmailBodyAppendDateTimeIdx > -1 Then
                                ReportParamValues(EmailBodyAppendDateTimeIdx) = RowFields(EmailBodyAppendDateTimeCol)
                            End If
                            If EmailBodyAppendDateTimeFormatIdx > -1 Then
                                ReportParamValues(EmailBodyAppendDateTimeFormatIdx) = RowFields(EmailBodyAppendDateTimeFormatCol)
                            End If
                            If EmailSmtpServerIdx > -1 Then
                                ReportParamValues(EmailSmtpServerIdx) = RowFields(EmailSmtpServerCol)
                            End If
                            If PrinterNameToUseIdx > -1 Then
                                ReportParamValues(PrinterNameToUseIdx) = RowFields(PrinterNameToUseCol)
                            End If
                            If PrinterUseCustomSizeIdx > -1 Then
                                ' The custom-size flag, height and width are sent as text. No
                                ' numeric check is made here, so they never set NumberError.
                                ReportParamValues(PrinterUseCustomSizeIdx) = RowFields(PrinterUseCustomSizeCol)
                            End If
                            If PrinterCustomHeightIdx > -1 Then
                                ReportParamValues(PrinterCustomHeightIdx) = RowFields(PrinterCustomHeightCol)
                            End If
                            If PrinterCustomWidthIdx > -1 Then
                                ReportParamValues(PrinterCustomWidthIdx) = RowFields(PrinterCustomWidthCol)
                            End If
                            If QueryStringIdx > -1 Then
                                ' The query string is passed after trimming only. A query
                                ' containing the separator must be quoted in the CSV, and doubled
                                ' quotes inside it arrive as single quotes.
                                ReportParamValues(QueryStringIdx) = RowFields(QueryStringCol)
                            End If
                            If UseTagValueForQueryStringIdx > -1 Then
                                ReportParamValues(UseTagValueForQueryStringIdx) = RowFields(UseTagValueForQueryStringCol)
                            End If
                            If OverrideEntireDataSourceWithQueryStringIdx > -1 Then
                                ReportParamValues(OverrideEntireDataSourceWithQueryStringIdx) = RowFields(OverrideEntireDataSourceWithQueryStringCol)
                            End If
                            If TagForQueryStringIdx > -1 Then
                                ReportParamValues(TagForQueryStringIdx) = RowFields(TagForQueryStringCol)
                            End If
                            If UseTagValueForConfirmationIdx > -1 Then
                                ReportParamValues(UseTagValueForConfirmationIdx) = RowFields(UseTagValueForConfirmationCol)
                            End If
                            If TagForConfirmationIdx > -1 Then
                                ReportParamValues(TagForConfirmationIdx) = RowFields(TagForConfirmationCol)
                            End If
                            If UseTagValueForErrorsIdx > -1 Then
                                ReportParamValues(UseTagValueForErrorsIdx) = RowFields(UseTagValueForErrorsCol)
                            End If
                            If TagForErrorsIdx > -1 Then
                                ReportParamValues(TagForErrorsIdx) = RowFields(TagForErrorsCol)
                            End If
                            If EmailUseCredentialsIdx > -1 Then
                                ReportParamValues(EmailUseCredentialsIdx) = RowFields(EmailUseCredentialsCol)
                            End If
                            If EMailOutgoingPortNumberIdx > -1 Then
                                ' The port number stays text and never sets NumberError, so a
                                ' non-numeric port does not fail the row in this function.
                                ReportParamValues(EMailOutgoingPortNumberIdx) = RowFields(EMailOutgoingPortNumberCol)
                            End If
                            If EMailUsernameIdx > -1 Then
                                ReportParamValues(EMailUsernameIdx) = RowFields(EMailUsernameCol)
                            End If
                            If EMailPasswordIdx > -1 Then
                                ' The password is taken as plain text from the CSV row and passed
                                ' on in that form.
                                ReportParamValues(EMailPasswordIdx) = RowFields(EMailPasswordCol)
                            End If
                            ' All recognised columns are written to this report in one call. The
                            ' same name and value arrays are reused for every row, and their
                            ' length never changes after the header is read.
                            If NumberError Then
                                ' A row listed here sends no values. If this row created the
                                ' report, that report remains with only what SecureAddReport gave
                                ' it and is still counted in AddedCount.
                                If ErrorVal = "" Then
                                    ErrorVal &= RowCount.ToString
                                Else
                                    ErrorVal &= ", " + RowCount.ToString
                                End If
                            Else
                                ' ReportName here is the trimmed field, and the empty strings and
                                ' True are passed as they stand. Nothing from the call is checked,
                                ' so a row counts as applied once the call returns.
                                Call SecureSetReport_Parameter_Values("", "", ReportColumns.ToArray(), ReportParamValues, ReportName, 1, True, CheckInstanceGUID)
                                ' Only reports found on the first lookup are counted here; reports
                                ' created by this row were already counted in AddedCount.
                                If ExistingReport = False Then UpdateCount += 1
                            End If
                        End If
                    End If
                End If
            Next
        End If
        '
        RetVal = AddedCount.ToString + " Reports Added " + vbCrLf + UpdateCount.ToString + " Reports Updated"
        ' With fewer than two elements in ReportStrings there are no data rows and nothing is
        ' read, so the result is Success with both counts 0.
        If ErrorVal = "" Then
            ' Example: with 2 reports created and 3 existing ones updated, RetVal reads "2 Reports
            ' Added " with a trailing space, then a line break and "3 Reports Updated".
            RetStrings(0) = "Success"
            RetStrings(1) = RetVal
            localCSVImportReports = RetStrings
        Else
            RetStrings(0) = "Error"
            ' Rows are listed by data-row number, counted from 1 after the header with blank rows
            ' included, e.g. "Errors in Rows:2, 5". The counts are still appended, because the
            ' rows that did import stay imported.
            RetStrings(1) = "Errors in Rows:" + ErrorVal + vbCrLf + RetVal
            localCSVImportReports = RetStrings
        End If
    End Function
End Class
