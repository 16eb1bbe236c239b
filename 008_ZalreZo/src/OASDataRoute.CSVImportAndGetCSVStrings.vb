Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Threading

Imports AutomatedSolutions.ASCommStd
Imports BrateRa
Imports BrilaRel

Partial Friend Class OASDataRoute

    ''' <summary>
    ''' Imports groups from DataRouteStrings and returns a two-element array: a status of "Success"
    ''' or "Error", then a message with the added and updated counts. The first line that is not
    ''' empty is the header and the rest are data rows. Each row is handled on its own: a bad row is
    ''' recorded by its number and skipped, while a missing Name column stops the import before any
    ''' row is touched. Each group is looked up by its Name cell, created if it is absent, and then
    ''' given the values of every recognised column present.
    ''' </summary>
    Private Shared Function localCSVImportDataRoutesProcess(ByVal DataRouteStrings() As String) As String()
        Dim ReturnStrings(1) As String
        Dim SuccessString As String = "? Data Route Groups Imported Successfully"
        ' Comma-separated list of rejected data row numbers; it stays empty when every row
        ' succeeds.
        Dim ErrorString As String = ""
        ' Holds the header once it has been read. While it is empty, each line is treated as the
        ' header, so empty lines before the header are skipped rather than counted as rows.
        Dim LineIDString As String = ""
        Dim Str As String
        Dim SplitString() As String
        Dim AddCount As Integer = 0
        ' Set when the current row created its group, so the row counts as an addition and not an
        ' update.
        Dim Added As Boolean
        Dim UpdateCount As Integer = 0
        ' Data-row counter used in error reports; the header is not counted, so the first data row
        ' is row 1.
        Dim lineCount As Integer = 0
        ' Column count of the header; a data row is accepted only when it splits into exactly this
        ' many values.
        Dim maxColCount As Integer
        Dim colCount As Integer
        Dim DataRouteName As String
        Dim DataRoute As ClassDataRoute

        'Fields
        Dim FieldsName As List(Of String) = New List(Of String)
        ' Holds one value per recognised column, in the order of FieldsName; it is sized once the
        ' header is read and reused for every row.
        Dim FieldsValues() As Object = {}

        'Columns
        Dim NameCol As Integer = -1             '0
        Dim RouteTypeCol As Integer = -1        '1
        Dim RouteRateCol As Integer = -1        '2
        Dim UseTagForRouteRateCol As Integer = -1       '3
        Dim TagForRouteRateCol As Integer = -1      '4
        Dim RouteActiveCol As Integer = -1      '5
        Dim UseTagForRouteActiveCol As Integer = -1        '6
        Dim TagForRouteActiveCol As Integer = -1       '7
        Dim TagForEventDrivenCol As Integer = -1            '8
        Dim EventDrivenDigitalRouteTypeCol As Integer = -1          '9
        Dim TimeOfDayCol As Integer = -1            '10

        ' Each *FieldsIndex is the slot of that setting in FieldsName and FieldsValues, handed out
        ' in a fixed order over the present columns only. Example: a header of Route Rate then
        ' Name gives Name slot 0 and RouteRate slot 1, whatever their column positions.
        Dim FieldsCount As Integer = 0
        Dim NameFieldsIndex As Integer = -1
        Dim RouteTypeFieldsIndex As Integer = -1
        Dim RouteRateFieldsIndex As Integer = -1
        Dim UseTagValueForRouteRateFieldsIndex As Integer = -1
        Dim TagForRouteRateFieldsIndex As Integer = -1
        Dim RouteActiveFieldsIndex As Integer = -1
        Dim UseTagValueToActivateRouteFieldsIndex As Integer = -1
        Dim TagForActivateRouteFieldsIndex As Integer = -1
        Dim TagForEventDrivenRouteFieldsIndex As Integer = -1
        Dim EventDrivenDigitalRouteTypeFieldsIndex As Integer = -1
        Dim TimeOfDayToRouteDataFieldsIndex As Integer = -1

        ' At least two lines are needed, a header plus one row. With fewer, no group is touched
        ' and the result is Success with both counts at zero.
        If DataRouteStrings.GetLength(0) - 1 > 0 Then
            Dim HdrString As String
            ' A comma is used when the header gives no other delimiter.
            Dim Delimiter As String = ","
            For Each Str In DataRouteStrings
                If LineIDString = "" Then
                    '================================================================================
                    ' Header Line
                    '================================================================================
                    LineIDString = Str

                    ' The delimiter is the character right after the first "Name" in the header,
                    ' so a header starting Name;Route Type yields a semicolon. If "Name" is absent
                    ' or ends the line, the comma stays; a missing Name caption is then rejected
                    ' once the captions have been read.
                    Dim nCol As Integer = LineIDString.IndexOf("Name")
                    If nCol >= 0 Then
                        If LineIDString.Length > (nCol + 4) Then
                            Delimiter = LineIDString.Substring(nCol + 4, 1)
                        End If
                    End If

                    ' The header is split plainly, with no quote handling, and its piece count
                    ' fixes maxColCount.
                    SplitString = Str.Split(Delimiter)
                    maxColCount = SplitString.GetLength(0)

                    ' Starts at -1 so that the increment at the top of the loop gives the first
                    ' column index 0.
                    colCount = -1

                    For Each HdrString In SplitString
                        '================================================================================
                        ' Obtain indexes of each column
                        '================================================================================
                        colCount = colCount + 1
                        ' Captions are trimmed and then compared exactly, case included.
                        ' Unrecognised captions such as Last Column are ignored but still count
                        ' toward maxColCount, and a repeated caption keeps its last position.
                        Dim HdrStringCmp As String = HdrString.Trim()

                        If HdrStringCmp = "Name" Then
                            NameCol = colCount
                        End If
                        If HdrStringCmp = "Route Type" Then
                            RouteTypeCol = colCount
                        End If
                        If HdrStringCmp = "Route Rate" Then
                            RouteRateCol = colCount
                        End If
                        If HdrStringCmp = "Use Tag Value For Route Rate" Then
                            UseTagForRouteRateCol = colCount
                        End If
                        If HdrStringCmp = "Tag For Route Rate" Then
                            TagForRouteRateCol = colCount
                        End If
                        If HdrStringCmp = "Route Active" Then
                            RouteActiveCol = colCount
                        End If
                        If HdrStringCmp = "Use Tag Value To Activate Route" Then
                            UseTagForRouteActiveCol = colCount
                        End If
                        If HdrStringCmp = "Tag For Activate Route" Then
                            TagForRouteActiveCol = colCount
                        End If
                        If HdrStringCmp = "Tag For Event Driven Route" Then
                            TagForEventDrivenCol = colCount
                        End If
                        If HdrStringCmp = "Event Driven Digital Route Type" Then
                            EventDrivenDigitalRouteTypeCol = colCount
                        End If
                        If HdrStringCmp = "Time Of Day To Route Data" Then
                            TimeOfDayCol = colCount
                        End If
                    Next

                    '================================================================================
                    ' Verify that there is at least one important column in place
                    '================================================================================
                    If NameCol < 0 Then
                        ' Name is the key for finding or creating each group, so without it
                        ' nothing can be imported.
                        ReturnStrings(0) = "Error"
                        ReturnStrings(1) = "No Data Route Groups were imported.  Name column is required"
                        Return ReturnStrings
                    End If

                    '================================================================================
                    ' Assign Columns to Fields index (fields will not contain every column absolute
                    ' because of the processing that occurs for the settings of the Field Values
                    '================================================================================
                    If NameCol > -1 Then
                        FieldsName.Add("Name")
                        ReDim FieldsValues(FieldsCount)
                        NameFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If RouteTypeCol > -1 Then
                        FieldsName.Add("RouteType")
                        ReDim FieldsValues(FieldsCount)
                        RouteTypeFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If RouteRateCol > -1 Then
                        FieldsName.Add("RouteRate")
                        ReDim FieldsValues(FieldsCount)
                        RouteRateFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If UseTagForRouteRateCol > -1 Then
                        FieldsName.Add("UseTagValueForRouteRate")
                        ReDim FieldsValues(FieldsCount)
                        UseTagValueForRouteRateFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If TagForRouteRateCol > -1 Then
                        FieldsName.Add("TagForRouteRate")
                        ReDim FieldsValues(FieldsCount)
                        TagForRouteRateFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If RouteActiveCol > -1 Then
                        FieldsName.Add("RouteActive")
                        ReDim FieldsValues(FieldsCount)
                        RouteActiveFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If UseTagForRouteActiveCol > -1 Then
                        FieldsName.Add("UseTagValueToActivateRoute")
                        ReDim FieldsValues(FieldsCount)
                        UseTagValueToActivateRouteFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If TagForRouteActiveCol > -1 Then
                        FieldsName.Add("TagForActivateRoute")
                        ReDim FieldsValues(FieldsCount)
                        TagForActivateRouteFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If TagForEventDrivenCol > -1 Then
                        FieldsName.Add("TagForEventDrivenRoute")
                        ReDim FieldsValues(FieldsCount)
                        TagForEventDrivenRouteFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If EventDrivenDigitalRouteTypeCol > -1 Then
                        FieldsName.Add("EventDrivenDigitalRouteType")
                        ReDim FieldsValues(FieldsCount)
                        EventDrivenDigitalRouteTypeFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If
                    If TimeOfDayCol > -1 Then
                        FieldsName.Add("TimeOfDayToRouteData")
                        ReDim FieldsValues(FieldsCount)
                        TimeOfDayToRouteDataFieldsIndex = FieldsCount
                        FieldsCount = FieldsCount + 1
                    End If

                Else
                    '================================================================================
                    ' Data Line
                    '================================================================================
                    Dim DataValues() As String = {}
                    Dim maxStringIndex As Integer
                    Dim charIndex As Integer
                    Dim scanIndex As Integer
                    Dim scanString As String = ""
                    Dim doNotAppend As Boolean

                    ' An empty row yields no values, so its count cannot match the header and it
                    ' is reported as an error row.
                    maxStringIndex = Str.Length
                    scanString = ""
                    If maxStringIndex > 0 Then

                        'Regular Processing
                        For charIndex = 0 To maxStringIndex - 1
                            ' True only at the first character of a row that is longer than one
                            ' character and starts with a double quote.
                            Dim leadFence As Boolean = (charIndex = 0 AndAlso maxStringIndex > 1 AndAlso Str(0) = Chr(34))
                            If leadFence OrElse Str(charIndex) = Delimiter Then
                                If leadFence Then
                                    ' A quote opening the line fences the first value, as if a
                                    ' delimiter stood before it.
                                    charIndex = -1
                                Else
                                    ' An ordinary delimiter closes the value collected so far,
                                    ' trimmed. Example: in x,y the comma stores x.
                                    ReDim Preserve DataValues(DataValues.GetLength(0))
                                    DataValues(DataValues.GetLength(0) - 1) = scanString.Trim()
                                    scanString = ""
                                End If

                                '================================================================================
                                ' Search for double quote fences
                                '================================================================================
                                If ((charIndex + 2) < maxStringIndex) AndAlso (Str(charIndex + 1) = Chr(34)) Then
                                    Dim nQuote As Integer

                                    charIndex = charIndex + 2
                                    nQuote = 1
                                    doNotAppend = False
                                    For scanIndex = charIndex To maxStringIndex - 1
                                        If Str(scanIndex) = Chr(34) Then
                                            nQuote = nQuote + 1
                                            ' A quote that is the last character closes the value
                                            ' and the row. This test comes first so that
                                            ' Str(scanIndex + 1) below is never read past the end.
                                            If scanIndex = maxStringIndex - 1 Then
                                                ReDim Preserve DataValues(DataValues.GetLength(0))
                                                DataValues(DataValues.GetLength(0) - 1) = scanString.Trim()
                                                scanString = ""
                                                charIndex = scanIndex
                                                Exit For
                                            ElseIf Str(scanIndex + 1) = Delimiter And (nQuote Mod 2) = 0 Then
                                                ReDim Preserve DataValues(DataValues.GetLength(0))
                                                DataValues(DataValues.GetLength(0) - 1) = scanString.Trim
                                                scanString = ""
                                                charIndex = scanIndex + 1
                                                Exit For
                                            End If

                                        End If

                                        ' Skips the second quote of a doubled pair; that quote was
                                        ' still counted in nQuote, which keeps the pairing count
                                        ' right.
                                        If doNotAppend = True Then
                                            doNotAppend = False
                                        Else
                                            scanString = scanString & Str(scanIndex)

                                            'Two quotes
                                            If Str(scanIndex) = Chr(34) AndAlso Str(scanIndex + 1) = Chr(34) Then
                                                doNotAppend = True
                                            End If
                                        End If
                                    Next
                                    ' When the fenced value ended on the last character, the outer
                                    ' index is left at the end so that the row loop stops.
                                    If scanIndex = maxStringIndex - 1 Then
                                        charIndex = scanIndex
                                    End If
                                End If
                            Else
                                '================================================================================
                                ' A double quote next to a delimiter is not part of the value
                                '================================================================================
                                If charIndex > 0 And charIndex < maxStringIndex - 1 Then
                                    If (Str(charIndex - 1) = Delimiter Or Str(charIndex + 1) = Delimiter) And Str(charIndex) = Chr(34) Then
                                        'Do Nothing
                                    Else
                                        scanString = scanString & Str(charIndex)
                                    End If
                                Else
                                    ' A quote as the first or last character of the line is
                                    ' dropped. A leading quote only reaches here on a
                                    ' one-character line.
                                    If Not Str(charIndex) = Chr(34) Then
                                        scanString = scanString & Str(charIndex)
                                    End If
                                End If
                            End If

                        Next
                        ' Stores the value left after the last delimiter. Nothing is stored when
                        ' the row ends with a delimiter, so a,b, gives two values, not three;
                        ' exported rows end with Last Column and avoid this.
                        If scanString.Length > 0 Then
                            ReDim Preserve DataValues(DataValues.GetLength(0))
                            DataValues(DataValues.GetLength(0) - 1) = scanString.Trim()
                            scanString = ""
                        End If
                    End If

                    ' The row number advances before the count check, so rejected and empty rows
                    ' still take a number and later rows keep their place in the error list.
                    colCount = DataValues.GetLength(0)
                    lineCount = lineCount + 1
                    '================================================================================
                    ' Add Data Route to Config Database
                    '================================================================================
                    If colCount <> maxColCount Then
                        If ErrorString = "" Then
                            ErrorString = ErrorString & lineCount.ToString
                        Else
                            ErrorString = ErrorString & ", " & lineCount.ToString
                        End If
                        Continue For
                    End If

                    '================================================================================
                    ' Add Data Route Group
                    '================================================================================
                    DataRouteName = DataValues(NameCol)
                    DataRoute = Nothing
                    Added = False
                    Try
                        DataRoute = DataRoutes.GetDataRoute(DataRouteName)
                    Catch ex As Exception
                        DataRoute = Nothing
                    End Try
                    If DataRoute Is Nothing Then
                        'Add Data Route Group
                        SecureAddDataRoute("", "", DataRouteName, True, True)

                        DataRoute = DataRoutes.GetDataRoute(DataRouteName)
                        If Not DataRoute Is Nothing Then
                            AddCount = AddCount + 1
                            Added = True
                        End If
                    End If
                    If DataRoute Is Nothing Then
                        If ErrorString = "" Then
                            ErrorString = ErrorString & lineCount.ToString
                        Else
                            ErrorString = ErrorString & ", " & lineCount.ToString
                        End If
                        Continue For
                    End If

                    '================================================================================
                    ' Determine Fields Values
                    '================================================================================
                    If NameFieldsIndex > -1 Then FieldsValues(NameFieldsIndex) = DataValues(NameCol)
                    If RouteTypeFieldsIndex > -1 Then FieldsValues(RouteTypeFieldsIndex) = DataValues(RouteTypeCol)
                    If RouteRateFieldsIndex > -1 Then
                        Try
                            ' A rate that contains a period is parsed with a fixed culture instead
                            ' of the current one, so its reading does not depend on the machine's
                            ' regional settings; other text uses the current culture. Any failure,
                            ' such as an empty or non-numeric cell, sets the rate to 1.0.
                            If DataValues(RouteRateCol).GetType Is GetType(String) AndAlso DataValues(RouteRateCol).Contains(".") Then
                                Dim MyLocalCultureInfo As IFormatProvider = New System.Globalization.CultureInfo(&H409, True)
                                FieldsValues(RouteRateFieldsIndex) = Convert.ToDouble(DataValues(RouteRateCol), MyLocalCultureInfo)
                            Else
                                FieldsValues(RouteRateFieldsIndex) = Convert.ToDouble(DataValues(RouteRateCol))
                            End If
                        Catch ex As Exception
                            FieldsValues(RouteRateFieldsIndex) = 1.0
                        End Try
                    End If
                    ' The remaining settings are passed as the trimmed cell text, without
                    ' conversion.
                    If UseTagValueForRouteRateFieldsIndex > -1 Then FieldsValues(UseTagValueForRouteRateFieldsIndex) = DataValues(UseTagForRouteRateCol)
                    If TagForRouteRateFieldsIndex > -1 Then FieldsValues(TagForRouteRateFieldsIndex) = DataValues(TagForRouteRateCol)
                    If RouteActiveFieldsIndex > -1 Then FieldsValues(RouteActiveFieldsIndex) = DataValues(RouteActiveCol)
                    If UseTagValueToActivateRouteFieldsIndex > -1 Then FieldsValues(UseTagValueToActivateRouteFieldsIndex) = DataValues(UseTagForRouteActiveCol)
                    If TagForActivateRouteFieldsIndex > -1 Then FieldsValues(TagForActivateRouteFieldsIndex) = DataValues(TagForRouteActiveCol)
                    If TagForEventDrivenRouteFieldsIndex > -1 Then FieldsValues(TagForEventDrivenRouteFieldsIndex) = DataValues(TagForEventDrivenCol)
                    If EventDrivenDigitalRouteTypeFieldsIndex > -1 Then FieldsValues(EventDrivenDigitalRouteTypeFieldsIndex) = DataValues(EventDrivenDigitalRouteTypeCol)
                    If TimeOfDayToRouteDataFieldsIndex > -1 Then
                        Try
                            Dim MyTimeString() As String
                            Dim MyHour As Integer = 0, MyMinute As Integer = 0, MySecond As Integer = 0
                            Dim MyTimeSpan As TimeSpan

                            ' Time of day is read as hours:minutes:seconds, with missing trailing
                            ' parts taken as zero, so 6:30 becomes 06:30:00. Parts are not
                            ' range-checked and simply add up, so 25:90 becomes one day and
                            ' 02:30:00. A non-numeric or empty part makes the whole value
                            ' midnight.
                            MyTimeString = DataValues(TimeOfDayCol).Split(":")
                            If MyTimeString.GetLength(0) > 0 Then
                                MyHour = Convert.ToInt32(MyTimeString(0))
                            End If
                            If MyTimeString.GetLength(0) > 1 Then
                                MyMinute = Convert.ToInt32(MyTimeString(1))
                            End If
                            If MyTimeString.GetLength(0) > 2 Then
                                MySecond = Convert.ToInt32(MyTimeString(2))
                            End If
                            MyTimeSpan = TimeSpan.FromHours(MyHour)
                            MyTimeSpan = MyTimeSpan.Add(TimeSpan.FromMinutes(MyMinute))
                            MyTimeSpan = MyTimeSpan.Add(TimeSpan.FromSeconds(MySecond))

                            FieldsValues(TimeOfDayToRouteDataFieldsIndex) = MyTimeSpan
                        Catch ex As Exception
                            FieldsValues(TimeOfDayToRouteDataFieldsIndex) = TimeSpan.FromHours(0)
                        End Try
                    End If

                    '================================================================================
                    ' Update Data Route Group field
                    '================================================================================
                    SecureSetDataRoute_Parameter_Values("", "", FieldsName.ToArray, FieldsValues, DataRouteName, 1, False, True, True)

                    ' A row whose group already existed counts as updated; this count does not
                    ' depend on anything the call above returns.
                    If Added = False Then
                        UpdateCount = UpdateCount + 1
                    End If
                End If

            Next
        End If

        ' The counts are reported either way. When rows failed, the message starts with their
        ' list, as in Errors in Rows:2, 5 followed by the counts, and the status is Error even if
        ' other rows succeeded.
        SuccessString = AddCount.ToString & " Data Route Groups Added " & ControlChars.NewLine & UpdateCount.ToString & " Data Route Groups Updated"
        If ErrorString = "" Then
            ReturnStrings(0) = "Success"
            ReturnStrings(1) = SuccessString
        Else
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Errors in Rows:" & ErrorString & ControlChars.NewLine & SuccessString
        End If

        Return ReturnStrings
    End Function

    ''' <summary>
    ''' Builds the header line used by exports. Its captions are exactly the ones the importer
    ''' matches, and Name comes first so the importer can read the delimiter from the character
    ''' after it when CSVDelimiter is one character. Last Column closes every line, so the last real
    ''' setting is never the final value.
    ''' </summary>
    Friend Shared Function CSVDataRouteHeaderString() As String
        CSVDataRouteHeaderString = "Name" & CSVDelimiter & "Route Type" & CSVDelimiter & "Route Rate" & CSVDelimiter &
            "Use Tag Value For Route Rate" & CSVDelimiter &
            "Tag For Route Rate" & CSVDelimiter &
            "Route Active" & CSVDelimiter &
            "Use Tag Value To Activate Route" & CSVDelimiter &
            "Tag For Activate Route" & CSVDelimiter &
            "Tag For Event Driven Route" & CSVDelimiter &
            "Event Driven Digital Route Type" & CSVDelimiter &
            "Time Of Day To Route Data" & CSVDelimiter &
            "Last Column"
    End Function

    '================================================================================
    '================================================================================
    Friend Shared Function SecureGetCSVDataRouteStringsWithFields(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        Dim ReturnStrings(1) As String
        Dim ReturnString As String
        Try
            ReturnString = ""
            ' The same ReturnString goes to both checks and is appended to whichever denial
            ' message is returned.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteGroupNames", ReturnString, False) = False Then
                If UseProtobuf Then
                    Dim CSVResponse As New BrilaRel.CSV_DB_With_Fields_Export
                    CSVResponse.ErrorString = "Invalid Security Access for Obtaining Data Route Group Names" & ControlChars.NewLine & ControlChars.NewLine & ReturnString
                    Return CSVResponse
                Else
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Invalid Security Access for Obtaining Data Route Group Names" & ControlChars.NewLine & ControlChars.NewLine & ReturnString
                    Return ReturnStrings
                End If
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteParameter", ReturnString, False) = False Then
                If UseProtobuf Then
                    Dim CSVResponse As New BrilaRel.CSV_DB_With_Fields_Export
                    CSVResponse.ErrorString = "Invalid Security Access for Obtaining Data Route Parameters" & ControlChars.NewLine & ControlChars.NewLine & ReturnString
                    Return CSVResponse
                Else
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Invalid Security Access for Obtaining Data Route Parameters" & ControlChars.NewLine & ControlChars.NewLine & ReturnString
                    Return ReturnStrings
                End If
            End If

            Return localGetCSVDataRouteStringsWithFields(CallDirectly, UseProtobuf)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetCSVDataRouteStringsWithFields: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Dim CSVResponse As New BrilaRel.CSV_DB_With_Fields_Export
                CSVResponse.ErrorString = "Error performing CSV Export for Data Route"
                Return CSVResponse
            Else
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Error performing CSV Export for Data Route"
                Return ReturnStrings
            End If
        End Try
    End Function

    '================================================================================
    '================================================================================
    Private Shared Function localGetCSVDataRouteStringsWithFields(ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        If CallDirectly = True Or OASRuntime.m_Stopped = True Then
            Return localGetCSVDataRouteStringsWithFieldsProcess(UseProtobuf)
        Else
            Dim MyGuid As String = System.Guid.NewGuid.ToString
            Dim MyOutput As Object
            SyncLock m_DataRouteConfigQueue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVDataRouteStringsWithFields", UseProtobuf, MyGuid))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop While Not m_DataRouteConfigResponses.ContainsKey(MyGuid)
            Dim TempObject As ClassNameAndObject = m_DataRouteConfigResponses(MyGuid)
            m_DataRouteConfigResponses.Remove(MyGuid)
            MyOutput = TempObject.Value
            Return MyOutput
        End If
    End Function
    ''' <summary>
    ''' Produces the group rows of localGetCSVDataRouteStringsProcess and, for each group, a table
    ''' of its fields. The plain result is an object array: "Success", the group-row array, then a
    ''' name and its field table for each group in key order. With UseProtobuf, the group rows go
    ''' into CSVDBStrings and each name and table go into a CSV_DB_Fields entry.
    ''' </summary>
    Private Shared Function localGetCSVDataRouteStringsWithFieldsProcess(ByVal UseProtobuf As Boolean) As Object
        Dim ReturnStrings As List(Of Object) = New List(Of Object)
        Dim CSVResponse As New BrilaRel.CSV_DB_With_Fields_Export
        Dim DBFieldsList As New List(Of BrilaRel.CSV_DB_Fields)
        If UseProtobuf = True Then
            ' The group rows are built here, before the separate snapshot below that drives the
            ' field tables, so the two come from different reads of the collection.
            CSVResponse.CSVDBStrings = localGetCSVDataRouteStringsProcess()
        Else
            ReturnStrings.Add("Success")
            ReturnStrings.Add(localGetCSVDataRouteStringsProcess)
        End If
        Dim i As Integer
        Dim MyDataRouteGroup As ClassDataRoute

        ' The collection is copied into a SortedList under its lock, so the lock is held only for
        ' the copy and the groups come out sorted by key. Add cannot meet a duplicate because the
        ' keys come from a dictionary.
        Dim tempSortedList As New SortedList
        SyncLock DataRoutes.colConfigDataRoutes
            Dim DataRoutesEnumerator As Dictionary(Of String, Object).Enumerator = DataRoutes.colConfigDataRoutes.GetEnumerator
            Do While DataRoutesEnumerator.MoveNext
                Dim element As KeyValuePair(Of String, Object) = DataRoutesEnumerator.Current
                tempSortedList.Add(element.Key, element.Value) 'Sort
            Loop
        End SyncLock

        If tempSortedList.Count > 0 Then
            For i = 0 To tempSortedList.Count - 1
                MyDataRouteGroup = tempSortedList.GetByIndex(i)
                ' Entries whose value is Nothing are skipped and produce no table.
                If MyDataRouteGroup Is Nothing = False Then
                    Dim DBFields As New BrilaRel.CSV_DB_Fields
                    If UseProtobuf = True Then
                        DBFields.DBName = MyDataRouteGroup.Name
                    Else
                        ReturnStrings.Add(MyDataRouteGroup.Name)
                    End If

                    Dim MyDataRouteGroupFields As ClassDataRouteField() = MyDataRouteGroup.DataRouteFields
                    ' Starts as two entries of Nothing, and that is what is sent for a group whose
                    ' field array is Nothing.
                    Dim MyStringArray(1) As String
                    If Not MyDataRouteGroupFields Is Nothing Then
                        Dim actualCount As Integer = MyDataRouteGroupFields.Count
                        ' Holds one row per field plus the caption row at index 0, so field i2
                        ' goes to i2 + 1. A group with three fields yields four rows, and a group
                        ' with none yields only the captions.
                        ReDim MyStringArray(actualCount)
                        MyStringArray(0) = "Destination Tag" & CSVDelimiter & "Use Source Tag" & CSVDelimiter & "Source Tag" & CSVDelimiter & "Source Value" & CSVDelimiter & "Source Value Data Type" & CSVDelimiter & "Delay Time"

                        Dim i2 As Integer = 0
                        For i2 = 0 To actualCount - 1
                            Dim UseSourceTag As String
                            If MyDataRouteGroupFields(i2).UseSourceTag Then
                                UseSourceTag = "1"
                            Else
                                UseSourceTag = "0"
                            End If
                            ' Defaults to Double for any type not listed below.
                            Dim SourceDataType As String = "Double"
                            Select Case MyDataRouteGroupFields(i2).SourceDataType
                                Case ClassOASProperties.RouteDataTypes.Boolean
                                    SourceDataType = "Boolean"
                                Case ClassOASProperties.RouteDataTypes.Byte
                                    SourceDataType = "Byte"
                                Case ClassOASProperties.RouteDataTypes.Double_x_Float
                                    SourceDataType = "Double"
                                Case ClassOASProperties.RouteDataTypes.Integer
                                    SourceDataType = "Integer"
                                Case ClassOASProperties.RouteDataTypes.Long_x_Integer
                                    SourceDataType = "Long Integer"
                                Case ClassOASProperties.RouteDataTypes.SByte
                                    SourceDataType = "SByte"
                                Case ClassOASProperties.RouteDataTypes.Short_x_Integer
                                    SourceDataType = "Short Integer"
                                Case ClassOASProperties.RouteDataTypes.Single_x_Float
                                    SourceDataType = "Single"
                                Case ClassOASProperties.RouteDataTypes.String
                                    SourceDataType = "String"
                                Case ClassOASProperties.RouteDataTypes.Unsigned_x_Integer
                                    SourceDataType = "Unsigned Integer"
                                Case ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer
                                    SourceDataType = "Unsigned Long Integer"
                                Case ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer
                                    SourceDataType = "Unsigned Short Integer"
                            End Select
                            ' Tag and value text pass through FullConvertForExcel, UseSourceTag is
                            ' written as 1 or 0, and the delay uses its default ToString form.
                            MyStringArray(i2 + 1) = ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroupFields(i2).DestinationTag) & CSVDelimiter &
                                                UseSourceTag & CSVDelimiter &
                                                ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroupFields(i2).SourceTag) & CSVDelimiter &
                                                ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroupFields(i2).SourceValue) & CSVDelimiter &
                                                SourceDataType & CSVDelimiter & MyDataRouteGroupFields(i2).DelayTime.ToString
                        Next i2
                    End If

                    If UseProtobuf = True Then
                        DBFields.CSVStrings = MyStringArray
                        DBFieldsList.Add(DBFields)
                    Else
                        ReturnStrings.Add(MyStringArray)
                    End If

                End If
            Next i
        End If

        If UseProtobuf = True Then
            CSVResponse.CSVDBFields = DBFieldsList.ToArray
            CSVResponse.Success = True
            Return CSVResponse
        Else
            Return ReturnStrings.ToArray
        End If

    End Function

    '================================================================================
    '================================================================================
    Friend Shared Function SecureGetCSVDataRouteStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Dim ReturnString As String
        Try
            ReturnString = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteGroupNames", ReturnString, False) = False Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Data Route Group Names" & ControlChars.NewLine & ControlChars.NewLine & ReturnString
                Return ReturnStrings
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteParameter", ReturnString, False) = False Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Data Route Parameters" & ControlChars.NewLine & ControlChars.NewLine & ReturnString
                Return ReturnStrings
            End If

            Return localGetCSVDataRouteStrings(CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetCSVDataRouteStrings: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Export for Data Route"
            Return ReturnStrings
        End Try
    End Function

    '================================================================================
    '================================================================================
    Private Shared Function localGetCSVDataRouteStrings(ByVal CallDirectly As Boolean) As String()
        If CallDirectly = True Or OASRuntime.m_Stopped = True Then
            Return localGetCSVDataRouteStringsProcess()
        Else
            Dim MyGuid As String = System.Guid.NewGuid.ToString
            Dim MyOutput As String()
            SyncLock m_DataRouteConfigQueue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVDataRouteStrings", Nothing, MyGuid))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop While Not m_DataRouteConfigResponses.ContainsKey(MyGuid)
            Dim TempObject As ClassNameAndObject = m_DataRouteConfigResponses(MyGuid)
            m_DataRouteConfigResponses.Remove(MyGuid)
            MyOutput = TempObject.Value
            Return MyOutput
        End If
    End Function
    ''' <summary>
    ''' Returns "Success" followed by one line per group, sorted by key, with the captions of
    ''' CSVDataRouteHeaderString in the same order and ending in Last Column. When no group is
    ''' written, or an exception occurs, it returns a two-element error array instead.
    ''' </summary>
    Private Shared Function localGetCSVDataRouteStringsProcess() As String()
        Dim ReturnStrings(1) As String
        Try
            Dim ReturnList As New List(Of String)
            ReturnList.Add("Success")
            Dim RecCount As Integer = 0
            Dim i As Integer
            Dim MyDataRouteGroup As ClassDataRoute
            Dim datString As String

            ' Takes its own sorted snapshot under the lock, in the same way as the fields export.
            Dim tempSortedList As New SortedList
            SyncLock DataRoutes.colConfigDataRoutes
                Dim DataRoutesEnumerator As Dictionary(Of String, Object).Enumerator = DataRoutes.colConfigDataRoutes.GetEnumerator
                Do While DataRoutesEnumerator.MoveNext
                    Dim element As KeyValuePair(Of String, Object) = DataRoutesEnumerator.Current
                    tempSortedList.Add(element.Key, element.Value) 'Sort
                Loop
            End SyncLock

            If tempSortedList.Count > 0 Then
                For i = 0 To tempSortedList.Count - 1
                    MyDataRouteGroup = tempSortedList.GetByIndex(i)
                    If MyDataRouteGroup Is Nothing = False Then

                        datString = ""
                        datString = datString & ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroup.Name) & CSVDelimiter
                        ' Route types are written as fixed words, and any value not listed is
                        ' written as EventDriven.
                        Select Case MyDataRouteGroup.RouteType
                            Case ClassOASProperties.RouteTypes.Continuous
                                datString = datString & "Continuous"
                            Case ClassOASProperties.RouteTypes.Event_x_Driven
                                datString = datString & "EventDriven"
                            Case ClassOASProperties.RouteTypes.Specific_x_Time_x_of_x_Day
                                datString = datString & "SpecificTimeOfDay"
                            Case ClassOASProperties.RouteTypes.Destination_x_Change
                                datString = datString & "DestinationChange"
                            Case ClassOASProperties.RouteTypes.Source_x_Change
                                datString = datString & "SourceChange"
                            Case Else 'Legacy Blank values setting
                                datString = datString & "EventDriven"
                        End Select
                        datString = datString & CSVDelimiter
                        ' The rate is written in its ToString form; the boolean settings that
                        ' follow are written as 1 or 0.
                        datString = datString & ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroup.RouteRate.ToString) & CSVDelimiter
                        If MyDataRouteGroup.UseTagValueForRouteRate = True Then
                            datString = datString & "1"
                        Else
                            datString = datString & "0"
                        End If
                        datString = datString & CSVDelimiter
                        datString = datString & ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroup.TagForRouteRate) & CSVDelimiter
                        If MyDataRouteGroup.RouteActive = True Then
                            datString = datString & "1"
                        Else
                            datString = datString & "0"
                        End If
                        datString = datString & CSVDelimiter
                        If MyDataRouteGroup.UseTagValueToActivateRoute = True Then
                            datString = datString & "1"
                        Else
                            datString = datString & "0"
                        End If
                        datString = datString & CSVDelimiter
                        datString = datString & ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroup.TagForActivateRoute) & CSVDelimiter
                        datString = datString & ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroup.TagForEventDrivenRoute) & CSVDelimiter
                        ' An event type not listed leaves this cell empty, but the delimiter is
                        ' still written so the columns stay aligned.
                        Select Case MyDataRouteGroup.EventDrivenDigitalRouteType
                            Case ClassOASProperties.EventRouteTypes.False_x_to_x_True
                                datString = datString & "FalseToTrue"
                            Case ClassOASProperties.EventRouteTypes.True_x_to_x_False
                                datString = datString & "TrueToFalse"
                            Case ClassOASProperties.EventRouteTypes.Both
                                datString = datString & "Both"
                        End Select
                        datString = datString & CSVDelimiter
                        datString = datString & ModuleCommon_Status.FullConvertForExcel(MyDataRouteGroup.TimeOfDayToRouteData.ToString)
                        datString = datString & CSVDelimiter
                        ' Every row ends with the Last Column sentinel, matching the last caption
                        ' of the header so that both have the same column count.
                        datString = datString & "Last Column"

                        ReturnList.Add(datString)

                        RecCount = RecCount + 1
                    End If
                Next i
            End If

            ' RecCount counts written rows; with none, the error array is returned instead of a
            ' list that holds only Success.
            If RecCount > 0 Then
                Return ReturnList.ToArray
            Else
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "There are no Data Route Groups to Export"
                Return ReturnStrings
            End If
        Catch ex As Exception
            ' Any failure discards the rows built so far and returns a generic two-element error.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetCSVDataRouteStrings: Main Exception: " & ex.Message)
            ReturnStrings = New String(1) {}
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV export for data route groups"
            Return ReturnStrings
        End Try
    End Function

End Class
