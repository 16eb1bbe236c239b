' Imports data logging groups from CSV text and, for each group, the tags or field definitions
' that belong to it. The field-aware import first runs the plain group import. It then looks up
' each named group in DBs, reads the delimiter from that group's heading row and splits every data
' row with a quote-aware scanner. The result is written back to the group: tag and alias pairs for
' narrow and Merlin logging types, ClassDBField definitions for every other type. The secured
' entry checks two user permissions and then runs the plain import, either on the calling thread
' or by queueing it on m_DBConfigQueue and polling m_DBConfigResponses for a reply stored under
' the request's guid, so a queued call returns only once something drains the queue and posts that
' reply.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Threading
#If IncludeMTConnect = "Y" Then
Imports MTConnect.Devices.Configurations
#End If

Partial Friend Class OASDataLog

    ''' <summary>
    ''' Shared queue of pending configuration requests. localCSVImportDBs adds ClassNameAndObject
    ''' items here, each tagged with a fresh guid, when the import must not run on the calling
    ''' thread.
    ''' </summary>
    Friend Shared m_DBConfigQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Replies to queued requests, keyed by the request's guid string. The waiting caller polls for
    ''' its key, reads the reply and removes it, so each entry lasts only until its requester
    ''' collects it. It is typed as IDictionary but backed by a ConcurrentDictionary, so the poster
    ''' and the poller can use it from different threads.
    ''' </summary>
    Friend Shared m_DBConfigResponses As IDictionary(Of String, Object) = New ConcurrentDictionary(Of String, Object)
#Region "Database Scripting"

    ''' <summary>
    ''' Applies a CSV import of logging groups, then applies each named group's tag list. Without
    ''' protobuf, DBValues holds the group CSV lines at index 0, followed by name and lines pairs. A
    ''' DBValues of length 5 therefore carries two groups, with names at 1 and 3 and lines at 2 and
    ''' 4. With protobuf the same data comes from locCSV_DB_With_Fields. The result is whatever
    ''' localCSVImportDBsProcess returns, and failures while applying one group's fields are
    ''' swallowed without changing it.
    ''' </summary>
    Private Shared Function localCSVImportDBsWithFieldsProcess(ByVal DBValues() As Object, ByVal locCSV_DB_With_Fields As BrilaRel.CSV_DB_With_Fields, ByVal UseProtobuf As Boolean) As String()
        '##################CSVDBWithFields
        Try
            Dim CSVDBStrings() As String
            If UseProtobuf Then
                CSVDBStrings = locCSV_DB_With_Fields.CSVDBStrings
            Else
                CSVDBStrings = CType(DBValues(0), String())
            End If
            Dim oneDB As ClassDB
            ' The groups are created or updated first, so the DBs.GetDB lookups below can find
            ' groups named in this same import. The array returned here becomes the function's
            ' return value.
            localCSVImportDBsWithFieldsProcess = localCSVImportDBsProcess(CSVDBStrings)

            Dim i As Integer
            Dim j As Integer
            Dim DBIndex As Integer

            Dim TagSpot As Integer
            Dim AliasSpot As Integer

            Dim FieldNameSpot As Integer
            Dim DataTypeSpot As Integer
            Dim TextLenSpot As Integer
            Dim InsertOnlySpotD As Integer

            Dim s As String = ","
            Dim locheading As String
            Dim headings() As String
            Dim SingleLine As String
            Dim Headers As New List(Of Object)
            Dim TagName As String
            Dim AliasTagName As String
            Dim locLength As Integer
            Dim holds As String = ""
            Dim DeleteString As Boolean
            Dim ImportFieldNames As String
            Dim DataTypeDB As ClassOASProperties.DataTypeDBTypes
            Dim TextLength As Integer
            Dim InsertOnlyYN As Boolean

            Dim FoundQuote As Boolean
            Dim QuoteCount As Integer
            Dim imod As Integer

            Dim CSVDBFieldName As String
            Dim CSVDBFieldStrings() As String
            Dim FieldCount As Integer

            If UseProtobuf Then
                ' With no field list, FieldCount stays 0 and only the plain group import above
                ' takes effect.
                If locCSV_DB_With_Fields.CSVDBFields Is Nothing Then
                    FieldCount = 0
                Else
                    FieldCount = locCSV_DB_With_Fields.CSVDBFields.Length
                End If
            Else
                ' Index 0 holds the group CSV, so the remaining entries are counted in pairs: a
                ' length of 5 gives (5 - 1) / 2 = 2.
                FieldCount = CInt((DBValues.GetLength(0) - 1) / 2)
            End If
            If FieldCount > 0 Then
                ' Group k reads its name from slot 2k+1 and its rows from slot 2k+2 in the untyped
                ' layout.
                For DBIndex = 0 To FieldCount - 1
                    If UseProtobuf Then
                        CSVDBFieldName = locCSV_DB_With_Fields.CSVDBFields(DBIndex).DBName
                        CSVDBFieldStrings = locCSV_DB_With_Fields.CSVDBFields(DBIndex).CSVStrings
                    Else
                        CSVDBFieldName = CStr(DBValues(DBIndex * 2 + 1))
                        CSVDBFieldStrings = CType(DBValues(DBIndex * 2 + 2), String())
                    End If
                    ' A name that GetDB cannot resolve, whether it throws or returns Nothing,
                    ' skips this group.
                    Try
                        oneDB = DBs.GetDB(CSVDBFieldName)
                    Catch ex As Exception
                        oneDB = Nothing
                    End Try
                    If Not oneDB Is Nothing Then
                        ' An exception anywhere in this block abandons only the current group.
                        ' Rows already collected for it are not assigned, and the loop moves on to
                        ' the next group.
                        Try
                            '*** Comma Delimit
                            s = ","
                            ' Row 0 is the heading line. The delimiter is the single character
                            ' right after the first "Tag", so "Tag;Alias" splits on ";", while a
                            ' heading that ends in Tag or lacks it keeps ",".
                            locheading = CSVDBFieldStrings(0)
                            TagSpot = locheading.IndexOf("Tag")
                            If TagSpot >= 0 Then
                                If locheading.Length > (TagSpot + 3) Then
                                    s = locheading.Substring(TagSpot + 3, 1)
                                End If
                            End If
                            '*********
                            headings = locheading.Split(s, StringSplitOptions.None)
                            ' Narrow, event-driven narrow, data-change narrow and Merlin groups
                            ' take a tag-to-alias list. Every other logging type gets field
                            ' definitions in the Else branch.
                            If oneDB.LoggingType = LoggingTypeTypes.ContinuousNarrow Or oneDB.LoggingType = LoggingTypeTypes.EventDrivenNarrow Or oneDB.LoggingType = LoggingTypeTypes.DataChangeNarrow Or oneDB.LoggingType = LoggingTypeTypes.Merlin Then
                                TagSpot = -1
                                AliasSpot = -1
                                ' HeaderCounter counts only recognized heading names, not all
                                ' columns. The row scanner compares against it when deciding
                                ' whether a trailing delimiter adds a final empty field.
                                Dim HeaderCounter As Integer = 0
                                Dim TagNamesAdded As New Dictionary(Of String, Object)
                                Dim TagNamesWithAlias As New List(Of Object)
                                i = 0
                                ' Headings are not trimmed, so names must match exactly, including
                                ' case and spaces. A repeated name keeps its last position.
                                For Each locheading In headings
                                    Select Case locheading
                                        Case "Tag"
                                            TagSpot = i
                                            HeaderCounter += 1
                                        Case "Alias"
                                            AliasSpot = i
                                            HeaderCounter += 1
                                    End Select
                                    i += 1
                                Next locheading
                                ' Without a Tag column, this group's tag list is left as it was.
                                If TagSpot > -1 Then
                                    ' Data rows start at index 1. Each row is split into Headers
                                    ' by a scanner that honours double quotes: a quoted field may
                                    ' contain the delimiter, and a doubled quote inside it yields
                                    ' one quote. With ",", the row "x,y",z parses to the two
                                    ' fields x,y and z.
                                    For i = 1 To CSVDBFieldStrings.GetLength(0) - 1
                                        SingleLine = CSVDBFieldStrings(i)
                                        Headers.Clear()
                                        locLength = SingleLine.Length
                                        holds = ""
                                        If locLength > 0 Then
                                            DeleteString = False
                                            ' An exception while scanning keeps the fields parsed
                                            ' so far, and the row is still used below.
                                            Try
                                                j = 0
                                                Do While j <= locLength - 1
                                                    ' A delimiter closes the field gathered in holds. A
                                                    ' quote in the first position opens a quoted first
                                                    ' field.
                                                    If CStr(SingleLine(j)) = s Or (j = 0 And SingleLine(j) = Chr(34)) Then
                                                        ' DeleteString is only ever set to False in this
                                                        ' method, so every delimiter after position 0 emits
                                                        ' the pending field, including an empty one: a,,b
                                                        ' gives a, an empty field and b.
                                                        If j > 0 And DeleteString = False Then
                                                            Headers.Add(holds.Trim)
                                                        End If
                                                        DeleteString = False
                                                        holds = ""
                                                        If j + 2 < locLength Then
                                                            ' And binds tighter than Or, so this reads (j > 0
                                                            ' And the next character is a quote) Or j = 0.
                                                            ' Quoted mode also needs at least two more
                                                            ' characters. j then skips the opening quote: one
                                                            ' step at position 0, two steps past a delimiter
                                                            ' plus quote.
                                                            If j > 0 And SingleLine(j + 1) = Chr(34) Or j = 0 Then
                                                                If j = 0 Then
                                                                    j = j + 1
                                                                Else
                                                                    j = j + 2
                                                                End If
                                                                ' QuoteCount starts at 1 for the opening quote. A
                                                                ' quote followed by the delimiter ends the field
                                                                ' only when the count is even. So in "a"",b" the
                                                                ' doubled quote does not end the field, and the
                                                                ' result is a",b.
                                                                QuoteCount = 1
                                                                FoundQuote = False
                                                                For imod = j To locLength - 1
                                                                    If SingleLine(imod) = Chr(34) Then
                                                                        QuoteCount = QuoteCount + 1
                                                                        ' A quote in the last position ends the row. The
                                                                        ' field is pushed here, and j moves to the end so
                                                                        ' the outer loop stops.
                                                                        If imod = locLength - 1 Then
                                                                            Headers.Add(holds.Trim)
                                                                            holds = ""
                                                                            j = imod
                                                                            Exit For
                                                                        Else
                                                                            If CStr(SingleLine(imod + 1)) = s And (QuoteCount Mod 2 = 0) Then
                                                                                ' Stopping on the closing quote leaves j there. The
                                                                                ' outer j += 1 then lands on the delimiter, which
                                                                                ' pushes holds.
                                                                                j = imod
                                                                                Exit For
                                                                            End If
                                                                        End If
                                                                    End If

                                                                    ' FoundQuote marks that the first quote of a pair
                                                                    ' was already appended, so the second is dropped and
                                                                    ' a""b becomes a"b.
                                                                    If FoundQuote Then
                                                                        FoundQuote = False
                                                                    Else
                                                                        holds = holds & SingleLine(imod)
                                                                        ' VB's And evaluates both sides, so SingleLine(imod
                                                                        ' + 1) throws whenever imod is the last index. The
                                                                        ' Catch then sets FoundQuote, which has no effect
                                                                        ' because the loop ends there.
                                                                        Try
                                                                            If SingleLine(imod) = Chr(34) And SingleLine(imod + 1) = Chr(34) Then
                                                                                FoundQuote = True
                                                                            End If
                                                                        Catch ex As Exception
                                                                            FoundQuote = True
                                                                        End Try
                                                                    End If
                                                                Next imod
                                                                ' After an Exit For at the last index, this keeps j
                                                                ' at the end so the outer loop finishes.
                                                                If imod = locLength - 1 Then
                                                                    j = imod
                                                                End If
                                                            End If
                                                        Else
                                                            ' A delimiter as the very last character adds one
                                                            ' empty trailing field, but only when that brings
                                                            ' the count up to the number of recognized headings.
                                                            ' With Tag and Alias headings, T1, parses to T1 and
                                                            ' an empty alias.
                                                            If j = locLength - 1 Then
                                                                If holds.Length = 0 Then
                                                                    If Headers.Count = HeaderCounter - 1 Then
                                                                        If CStr(SingleLine(j)) = s Then
                                                                            Headers.Add(holds.Trim)
                                                                            holds = ""
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                    ElseIf j > 0 And j < locLength - 1 Then
                                                        ' Inside a row, a quote next to a delimiter is
                                                        ' dropped as a boundary quote. Other characters,
                                                        ' including other quotes, are kept.
                                                        If Not ((CStr(SingleLine(j - 1)) = s Or CStr(SingleLine(j + 1)) = s) And SingleLine(j) = Chr(34)) Then
                                                            holds = holds & SingleLine(j)
                                                        End If
                                                    Else
                                                        ' The first and last characters are kept unless they
                                                        ' are quotes, so a closing quote at the end of the
                                                        ' row is dropped.
                                                        If SingleLine(j) <> Chr(34) Then
                                                            holds = holds & SingleLine(j)
                                                        End If
                                                    End If
                                                    j += 1
                                                Loop

                                                ' The last field has no delimiter after it, so it is
                                                ' pushed here when it is not empty.
                                                If holds.Length > 0 Then
                                                    Headers.Add(holds.Trim)
                                                    holds = ""
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        ' A row with fewer than TagSpot + 1 fields, including an
                                        ' empty line, is skipped. A row without an alias cell
                                        ' uses the tag as its alias.
                                        If Headers.Count <= TagSpot Then Continue For
                                        TagName = CStr(Headers(TagSpot))
                                        If AliasSpot > -1 AndAlso AliasSpot < Headers.Count Then
                                            AliasTagName = CStr(Headers(AliasSpot))
                                        Else
                                            AliasTagName = TagName
                                        End If
                                        ' Rows with an empty tag are ignored. A tag seen again
                                        ' keeps its first alias, and later duplicates are dropped.
                                        If TagName <> "" Then
                                            If Not TagNamesAdded.ContainsKey(TagName) Then
                                                TagNamesAdded.Add(TagName, AliasTagName)
                                                TagNamesWithAlias.Add(New ClassTagNamesWithAlias(TagName, AliasTagName))
                                            End If
                                        End If
                                    Next i
                                    ' Only a non-empty result replaces DataChangeTagsWithAlias, so
                                    ' a group whose rows yield no tag keeps its earlier list.
                                    If TagNamesWithAlias.Count > 0 Then
                                        Dim TagNameArray As String()
                                        ' Pairs are flattened as tag, alias, tag, alias: two tags
                                        ' give a four-element array with tags at even indexes and
                                        ' aliases at odd ones. TagSpot is reused below as the pair
                                        ' counter.
                                        ReDim TagNameArray(TagNamesWithAlias.Count * 2 - 1)
                                        TagSpot = 0
                                        For Each thing As ClassTagNamesWithAlias In TagNamesWithAlias
                                            TagNameArray(TagSpot * 2) = thing.TagName
                                            TagNameArray(TagSpot * 2 + 1) = thing.AliasName
                                            TagSpot = TagSpot + 1
                                        Next
                                        oneDB.DataChangeTagsWithAlias = TagNameArray
                                    End If
                                End If
                            Else
                                ' This branch recognizes five headings. Only Tag is required; the
                                ' other four fall back to per-row defaults.
                                TagSpot = -1
                                FieldNameSpot = -1
                                DataTypeSpot = -1
                                TextLenSpot = -1
                                InsertOnlySpotD = -1
                                Dim HeaderCounter As Integer = 0
                                ' Keyed by the cleaned field name, so of two rows that clean to
                                ' the same name only the first is kept.
                                Dim DBFieldNamesAdded As New Dictionary(Of String, Object)
                                Dim DBFields As New List(Of Object)

                                i = 0
                                For Each locheading In headings
                                    Select Case locheading
                                        Case "Tag"
                                            TagSpot = i
                                            HeaderCounter += 1
                                        Case "Field Name"
                                            FieldNameSpot = i
                                            HeaderCounter += 1
                                        Case "Data Type"
                                            DataTypeSpot = i
                                            HeaderCounter += 1
                                        Case "Text Length"
                                            TextLenSpot = i
                                            HeaderCounter += 1
                                        Case "Insert Only"
                                            InsertOnlySpotD = i
                                            HeaderCounter += 1
                                    End Select
                                    i += 1
                                Next locheading
                                If TagSpot > -1 Then
                                    ' Rows are split by the same quote-aware scanner as in the
                                    ' narrow branch, with the same rules for delimiters, doubled
                                    ' quotes and trailing empty fields.
                                    For i = 1 To CSVDBFieldStrings.GetLength(0) - 1
                                        SingleLine = CSVDBFieldStrings(i)
                                        Headers.Clear()
                                        locLength = SingleLine.Length
                                        holds = ""
                                        If locLength > 0 Then
                                            DeleteString = False
                                            Try
                                                j = 0
                                                Do While j <= locLength - 1
                                                    If CStr(SingleLine(j)) = s Or (j = 0 And SingleLine(j) = Chr(34)) Then
                                                        If j > 0 And DeleteString = False Then
                                                            Headers.Add(holds.Trim)
                                                        End If
                                                        DeleteString = False
                                                        holds = ""
                                                        If j + 2 < locLength Then
                                                            If j > 0 And SingleLine(j + 1) = Chr(34) Or j = 0 Then
                                                                If j = 0 Then
                                                                    j = j + 1
                                                                Else
                                                                    j = j + 2
                                                                End If
                                                                QuoteCount = 1
                                                                FoundQuote = False
                                                                For imod = j To locLength - 1
                                                                    If SingleLine(imod) = Chr(34) Then
                                                                        QuoteCount = QuoteCount + 1
                                                                        If imod = locLength - 1 Then
                                                                            Headers.Add(holds.Trim)
                                                                            holds = ""
                                                                            j = imod
                                                                            Exit For
                                                                        Else
                                                                            If CStr(SingleLine(imod + 1)) = s And (QuoteCount Mod 2 = 0) Then
                                                                                j = imod
                                                                                Exit For
                                                                            End If
                                                                        End If
                                                                    End If

                                                                    If FoundQuote Then
                                                                        FoundQuote = False
                                                                    Else
                                                                        holds = holds & SingleLine(imod)
                                                                        Try
                                                                            If SingleLine(imod) = Chr(34) And SingleLine(imod + 1) = Chr(34) Then
                                                                                FoundQuote = True
                                                                            End If
                                                                        Catch ex As Exception
                                                                            FoundQuote = True
                                                                        End Try
                                                                    End If
                                                                Next imod
                                                                If imod = locLength - 1 Then
                                                                    j = imod
                                                                End If
                                                            End If
                                                        Else
                                                            If j = locLength - 1 Then
                                                                If holds.Length = 0 Then
                                                                    If Headers.Count = HeaderCounter - 1 Then
                                                                        If CStr(SingleLine(j)) = s Then
                                                                            Headers.Add(holds.Trim)
                                                                            holds = ""
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                    ElseIf j > 0 And j < locLength - 1 Then
                                                        If Not ((CStr(SingleLine(j - 1)) = s Or CStr(SingleLine(j + 1)) = s) And SingleLine(j) = Chr(34)) Then
                                                            holds = holds & SingleLine(j)
                                                        End If
                                                    Else
                                                        If SingleLine(j) <> Chr(34) Then
                                                            holds = holds & SingleLine(j)
                                                        End If
                                                    End If
                                                    j += 1
                                                Loop

                                                If holds.Length > 0 Then
                                                    Headers.Add(holds.Trim)
                                                    holds = ""
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        ' The heading's column index is used directly as a field
                                        ' index, so data rows must follow the heading's column
                                        ' order.
                                        If Headers.Count <= TagSpot Then Continue For
                                        TagName = CStr(Headers(TagSpot))
                                        AliasTagName = ""
                                        If FieldNameSpot > -1 AndAlso FieldNameSpot < Headers.Count Then
                                            AliasTagName = CStr(Headers(FieldNameSpot))
                                        End If
                                        ' The column name is taken from Field Name when that cell
                                        ' is present and not empty, otherwise from the tag. Either
                                        ' way it passes through CleanDBFieldName, and the cleaned
                                        ' name is what the duplicate check uses.
                                        If AliasTagName = "" Then
                                            ImportFieldNames = CleanDBFieldName(TagName, False)
                                        Else
                                            ImportFieldNames = CleanDBFieldName(AliasTagName, False)
                                        End If
                                        ' Text Length defaults to 100 when the column is absent.
                                        ' It also defaults to 100 when the cell is empty, is not a
                                        ' number or lies beyond a short row, since each of those
                                        ' throws into this Catch.
                                        If TextLenSpot > -1 Then
                                            Try
                                                TextLength = Convert.ToInt32(Headers(TextLenSpot))
                                            Catch ex As Exception
                                                TextLength = 100
                                            End Try
                                        Else
                                            TextLength = 100
                                        End If
                                        If DataTypeSpot > -1 AndAlso DataTypeSpot < Headers.Count Then
                                            ' Matching ignores case. CHAR maps to the same type as
                                            ' STRING, and an unknown or absent type becomes
                                            ' DoubleFloatData, as does a row too short for this
                                            ' column.
                                            Select Case CStr(Headers(DataTypeSpot)).ToUpper
                                                Case "BOOLEAN"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.BooleanData
                                                Case "DOUBLE"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                Case "SINGLE"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                Case "INTEGER"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.IntegerData
                                                Case "STRING"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.StringData
                                                Case "CHAR"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.StringData
                                                Case "NCHAR"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.NChar
                                                Case "VARCHAR"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.Varchar
                                                Case "NVARCHAR"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.NVarchar
                                                Case "DATE/TIME"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                Case "LONG"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.LongInteger
                                                Case "SHORT"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                Case "SBYTE"
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                Case Else
                                                    DataTypeDB = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                            End Select
                                        Else
                                            DataTypeDB = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        End If
                                        ' Insert Only is converted with CBool, which accepts text
                                        ' such as True or False, and a row too short for the
                                        ' column gets False. A cell CBool cannot convert throws to
                                        ' the per-group Catch, leaving this group's DBFields
                                        ' unassigned.
                                        If InsertOnlySpotD > -1 AndAlso InsertOnlySpotD < Headers.Count Then
                                            If CBool(Headers(InsertOnlySpotD)) = True Then
                                                InsertOnlyYN = True
                                            Else
                                                InsertOnlyYN = False
                                            End If
                                        Else
                                            InsertOnlyYN = False
                                        End If
                                        ' A row with an empty tag adds no field. The tag cell may
                                        ' hold several values separated by ;x;, and these are
                                        ' split into an array for ClassDBField: A;x;B gives A and
                                        ' B.
                                        If TagName <> "" Then
                                            If Not DBFieldNamesAdded.ContainsKey(ImportFieldNames) Then
                                                Dim delim(0) As String
                                                delim(0) = ";x;"
                                                Dim DataTypeValues() As String = TagName.Split(delim, StringSplitOptions.None)
                                                DBFieldNamesAdded.Add(ImportFieldNames, ImportFieldNames)
                                                DBFields.Add(New ClassDBField(ImportFieldNames, DataTypeValues, DataTypeDB, TextLength, InsertOnlyYN))
                                            End If
                                        End If

                                    Next i
                                    ' As with tags, DBFields is replaced only when at least one
                                    ' field was collected.
                                    If DBFields.Count > 0 Then
                                        Dim capacity As Integer = DBFields.Count
                                        Dim DBFieldsArray(capacity - 1) As ClassDBField
                                        If capacity > 0 Then DBFields.CopyTo(DBFieldsArray, 0)
                                        oneDB.DBFields = DBFieldsArray
                                    End If
                                End If
                            End If

                        Catch ex As Exception

                        End Try
                    End If
                Next DBIndex
            End If
        Catch ex As Exception
            '#################################################################################

            Return New String() {"Error", "Error importing logging groups Exception: " & ex.Message}
        End Try

    End Function


    ''' <summary>
    ''' Requires the user to pass both the add-group and the set-parameter checks, in that order,
    ''' before importing. Every result is a two-element array with a status in slot 0 and a message
    ''' in slot 1. A failed check returns "Error" with ReturnMessage appended to the text.
    ''' </summary>
    Friend Shared Function SecureCSVImportDBs(SecUserName As String, SecPasswordEncrypted As String, DBStrings() As String, CallDirectly As Boolean) As String()
        Try
            Dim ReturnMessage As String = ""
            Dim ReturnStrings(1) As String
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataLoggingGroup", ReturnMessage, False) = False Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Adding Logging Groups" & vbCrLf & vbCrLf & ReturnMessage
                Return ReturnStrings
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", ReturnMessage, False) = False Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Setting Data Logging Parameters" & vbCrLf & vbCrLf & ReturnMessage
                Return ReturnStrings
            End If
            ' Any exception that reaches this point is logged when error logging is on and becomes
            ' the generic error pair in the Catch.
            Return localCSVImportDBs(DBStrings, CallDirectly)
            '*********************** END SECURITY VALIDATION **********************************
        Catch Ex As Exception
            Dim ReturnStrings(1) As String
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureCSVImportDBs: Main Exception: " & Ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Adding Logging Groups"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' Runs the plain group import on the calling thread when the caller asks for that or the
    ''' runtime is stopped. Otherwise it hands the work to whatever drains m_DBConfigQueue and
    ''' blocks until a reply arrives.
    ''' </summary>
    Private Shared Function localCSVImportDBs(DBStrings As String(), CallDirectly As Boolean) As String()
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localCSVImportDBsProcess(DBStrings)
        Else
            ' A fresh guid tags the request so its reply can be matched to this caller among
            ' concurrent requests.
            Dim guid As String = System.Guid.NewGuid().ToString
            ' The SyncLock serializes this enqueue with any other code that locks the same queue
            ' object; the ConcurrentQueue itself would accept the item without it.
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportDBs", DBStrings, guid))
            End SyncLock
            Dim NameAndObject As ClassNameAndObject
            ' Polls every 50 ms with no timeout, so if no reply is ever stored under this guid,
            ' the calling thread waits indefinitely.
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(guid)
            ' The reply must be a ClassNameAndObject whose Value is the String() result. Removing
            ' the key right after reading it stops the dictionary from growing with replies
            ' already served.
            NameAndObject = m_DBConfigResponses(guid)
            m_DBConfigResponses.Remove(guid)
            Return NameAndObject.Value
        End If
    End Function

#End Region  'Database Scripting

End Class
