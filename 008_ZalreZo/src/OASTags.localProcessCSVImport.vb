' Reads tag definitions from CSV text lines or from pre-split value arrays, including REST
' elements that each carry their own header and values, then creates missing groups and tags and
' sets their parameter properties. The header is mapped to a Tag column, group-property columns
' and known parameter/property columns through m_CSVImportTagPropertyNames. Each data row is split
' by a quote-aware character scanner, converted per property, checked against the configured
' driver interfaces and queued as a ClassTagAndParameterForSet. Queued rows are committed between
' a wait on m_Ev_CSVImpAllSet and a signal of m_Ev_CSVImpAllClr, and group blocks are then applied
' in CompareGroupPathDepth order. Last, the shared ..._ListFromCSVImport batches are sent to the
' driver, UDP and client-tag handlers and cleared.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports ZalreZo.OASDrivers

Partial Friend Class OASTags

    ''' <summary>
    ''' Returns a two-element array: element 0 is "Success" or "Error" and element 1 is the message.
    ''' SetWithValues selects TagValues over TagStrings. FromRESTAPI means every TagValues element
    ''' holds its own header array and value array, so the shared header pass is skipped. A
    ''' non-empty guidString keys an AddTagsConfirmations entry that is removed whenever no tag is
    ''' created or no driver interface additions are sent. SecUserName and SecPasswordEncrypted go
    ''' to SecureAddTag and ApplyGroupCSVBlock. localMasterOverride goes only to SecureAddTag.
    ''' </summary>
    Friend Shared Function localProcessCSVImport(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagStrings() As String, ByVal TagValues() As Object, ByVal SetWithValues As Boolean, ByVal FromRESTAPI As Boolean, ByVal localMasterOverride As Boolean, ByVal guidString As String) As String()

        'NOTE:  These names are now read from the Driver DLLs: UDIValueCSVImportTagPropertyNames for UDI DLLs and ValueCSVImportTagPropertyNames for Non-UDI DLLs
        'PropertyName,ParameterName
        'PropertyName can be any name and also is used to match for Properties in the DLLs.
        'ParameterName, MUST BE one of the valid Parameter names in the DLL

        'The only special considerations for any of the ParameterNames is ParameterName = "Value".  The "Value" parameter is used to set the Driver Interface or Non-Interface type so if it is assigned then it needs to be a Driver Interface or Non-Interface type name.

        'https://en.wikipedia.org/wiki/Comma-separated_values
        'RFC 4180 and CSV as implemented by MS Excel
        '  comma is field delimiter 
        '  carriage return, line feed is record delimiter
        '  double-quote is escape character
        '  Fields with embedded commas or double-quote characters must be quoted.
        '  Each of the embedded double-quote characters must be represented by two double-quote characters.
        '.Csv Export/Import conventions
        '//  In .csv a "" inside of an element is a single "
        '//  In .csv, "" is an empty string
        '//  In .csv, An empty string between commas is an empty element that was not written by the export
        Dim ReturnStrings(1) As String
        ' m_LastIndexInProcessValuesMasterStep39 is set to a stage number at each phase (3, 4, 5,
        ' 6, 7, 10, 11 per row, then 8 and 9 per commit, then 30), so its value shows the last
        ' stage reached. The numbers do not rise in the order the stages run.
        m_LastIndexInProcessValuesMasterStep39 = 3
        Try

            'NOTES
            'Export of .csv 
            'Tag,Description,Parameter,Property Name,Property Value
            ' Note only an Unquoted comma is a field delimiter.

            'Export of the CSV will include headers in the first line.
            'This import needs to recognize column names and column locations.

            'GROUP LEVEL CSV Export
            'Tag/Group Name.Parameter,  The "Tag/Group Name" is the fully qualified name of the Tag.
            'The group name is parsed and groups are added to ensure the full heirarchy from base exists.  If a new Tag is needed then the Tag is created and then the properties are set on the tag.

            'RECOMMENDATIONS FOR CSV IMPORTS
            'In the Property Value columns, do not try to put commas in the data without using quotes.
            'If the data is a comma then wrap the commma in a double quote element.
            'If you want a double-quote (") then you need to embed quotes as "",

            Dim ReturnString As String = "? Tags Imported Successfully"
            ' ErrorRows builds a comma-separated list of row numbers, some followed by a reason
            ' text. Any content at all turns the final status into "Error", which is why every
            ' failure path appends to it with the same ", " pattern.
            Dim ErrorRows As New StringBuilder
            Dim HeaderLineRead As Boolean = False
            Dim HeaderLine As New StringBuilder
            Dim lutpindex As Integer
            ' In string mode CSVLines gets one List(Of Object) of trimmed field strings per parsed
            ' data line. The header line is never added, so index 0 is the first data row.
            Dim CSVLines As New List(Of Object) 'A List of a List of strings
            Dim lincnt As Integer
            Dim ColumnCount As Integer
            Dim linindex As Integer = 0
            Dim sbGroupName As New StringBuilder
            Dim LineParameters As String()
            Dim scndx As Integer
            Dim PrevQuoteComma As Boolean
            Dim ShowWarning As Boolean = False
            ' Only rows that pass the column-count, name, property-conversion and driver-interface
            ' checks are collected here. Nothing in the tag database is created or changed until
            ' every row has been parsed.
            Dim NewCSVTagsToAdd As New List(Of Object)

            'Verify Driver Interfaces exist based on DriverInterface name
            Dim allInterfaceNames() As String = {}
            Dim allInterfaceTypes() As String = {}

            ' localGetDriverInterfaceNamesAndTypes returns two parallel arrays, with names in
            ' element 0 and type names in element 1, so index m of one belongs to index m of the
            ' other.
            Dim colinfo() As Object = localGetDriverInterfaceNamesAndTypes(-1, True, False)
            allInterfaceNames = colinfo(0)
            allInterfaceTypes = colinfo(1)

            'create a hash table to look up the driver interface type for the driver interface name
            'to make sure the driver interface type matches the driver interface name set in the CSV file
            Dim allInterfaceHash As New Dictionary(Of String, Object)

            ' Builds the name-to-type lookup used to validate driver interface rows. Blank names
            ' are skipped, and for a repeated name the first type wins. For example, names {A, A}
            ' with types {MODBUS, OPCUA} map A to MODBUS.
            For m As Integer = 0 To allInterfaceNames.GetLength(0) - 1
                If allInterfaceNames(m) <> "" Then
                    If Not allInterfaceHash.ContainsKey(allInterfaceNames(m)) Then
                        allInterfaceHash.Add(allInterfaceNames(m), allInterfaceTypes(m))
                    End If
                End If
            Next

            ' fieldcount and TagColumnIndex are set by the header pass, or per element for REST
            ' input. Every data row is measured against fieldcount, and the tag name is read from
            ' TagColumnIndex.
            Dim fieldcount As Integer = 0
            Dim TagColumnIndex As Integer = -1

            ' AllActiveTagGroupIndexes maps a header column index to the level returned by
            ' ParseGroupColumnLevel. AllTagGroupFields maps the same column index to its group
            ' field name. Both are filled only from header tokens other than Tag whose level is
            ' above zero.
            Dim AllActiveTagGroupIndexes As New Dictionary(Of Integer, Integer) ' An Index of index, Group Depth
            Dim AllTagGroupFields As New Dictionary(Of Integer, String)
            ' TagGroupBlocks keys a group path, taken from the "Path" field, to the field/value
            ' dictionary first seen for it. Later rows naming the same path must agree with that
            ' dictionary or they are reported as conflicting.
            Dim TagGroupBlocks As New Dictionary(Of String, Dictionary(Of String, String))
            ' CSVTagPropertyHash maps a ParameterName to a ClassCSVPropertiesAndColumnIndexes that
            ' lists each of that parameter's property names with the column it is read from. This
            ' lets one parameter gather several columns.
            Dim CSVTagPropertyHash As New Dictionary(Of String, Object)
            Dim aColInfo As ClassCSVPropertiesAndColumnIndexes
            Dim aCSVParamPropName As ClassCSVParameterAndPropertyName
            Dim boolIsDriverInterfaceTag As Boolean
            Dim boolValidDriverInterface As Boolean

            'Verify that all field names used in CSV import are defined in the Name and Parameter and PropertyName storage for property names --- unknown property names will be ignored
            If OASUDI.m_UDIDriverSDK.CSVPropertyNamesChecked = False Then
                OASUDI.m_UDIDriverSDK.CSVPropertyNamesChecked = True
                SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                    'Make sure the CSV parameter and property names are known
                    For Each ParamAndPropName In OASUDI.m_UDIDriverSDK.AllTagUDICSVImportTagPropertyNamesHashtable
                        If Not m_CSVImportTagPropertyNames.ContainsKey(ParamAndPropName.Key) Then
                            m_CSVImportTagPropertyNames.Add(ParamAndPropName.Key, ParamAndPropName.Value)
                        End If
                    Next
                End SyncLock
            End If

            Dim LineLimit As Integer
            If SetWithValues = True Then
                If FromRESTAPI = True Then
                    LineLimit = TagValues.GetLength(0)
                Else
                    LineLimit = TagValues.GetLength(0) - 1
                End If
            Else
                LineLimit = TagStrings.GetLength(0) - 1
            End If

            ' A lone header line gives LineLimit 0 and skips parsing, which leaves CSVLines empty
            ' and nothing to commit. In value mode only the lincnt = 0 pass does work, reading the
            ' header array; data rows are taken straight from TagValues later.
            If LineLimit > 0 And FromRESTAPI = False Then
                '   Two cases with just strings or with values.
                '   When TagStrings are set
                '       The TagStrings is an array of strings where each element is one line of the CSV file
                '   When TagValues is set.
                '       The first element of TagValues is the array of header names and the remaining elements are the row values

                Dim TokenString As String = ","
                For lincnt = 0 To LineLimit
                    If SetWithValues = False Then
                        ' HeaderLine is reused as the buffer for every line, not only the header.
                        ' It is emptied and refilled with each string line before that line is
                        ' scanned.
                        HeaderLine.Length = 0
                        HeaderLine.Append(TagStrings(lincnt))
                    End If

                    If HeaderLineRead = False Then
                        HeaderLineRead = True
                        'This block is executed when the first line is read, the CSV formated string of the headers
                        'Now, build the Property Name to Index in Line Hash where Property name is the Index to the column to find the row value
                        Dim LineString As String = ""
                        If SetWithValues = False Then
                            LineString = TagStrings(lincnt)
                            '********************************************************************
                            'Separator detection from the character following the Tag header
                            Dim TagReservedLabelIndx As Integer = LineString.IndexOf("Tag")
                            ' The separator is the one character that follows the first "Tag" in
                            ' the header, so "Tag;Description" switches all parsing to ';'.
                            ' IndexOf is case-sensitive and also matches "Tag" inside a longer
                            ' name. If "Tag" is absent, the comma default stays.
                            If TagReservedLabelIndx >= 0 Then
                                TokenString = LineString.Substring(TagReservedLabelIndx + 3, 1)
                            End If
                            '********************************************************************
                        End If
                        If SetWithValues = True Then
                            Dim VarValuesList As Object() = TagValues(lincnt)
                            ' In value mode the header is the object array TagValues(0). Copying
                            ' it into a String array needs every element to be a String, otherwise
                            ' the copy throws and the outer catch ends the import.
                            LineParameters = New String(VarValuesList.GetLength(0) - 1) {}
                            VarValuesList.CopyTo(LineParameters, 0)
                        Else
                            ' The header is split on the separator alone, with no quote handling,
                            ' so header names must not contain the separator character.
                            LineParameters = LineString.ToString.Split(TokenString, StringSplitOptions.None)
                        End If
                        ' fieldcount is the header's column count. Every data row must have
                        ' exactly this many fields, or it is reported and skipped.
                        fieldcount = LineParameters.GetLength(0)
                        lutpindex = -1

                        Dim intGroupIndentation As Integer
                        ' Each trimmed header token is classified by its position as the Tag
                        ' column, a group column, a known property column, or ignored. For
                        ' example, "Tag, Description" has its spaces trimmed, so Tag is found at 0
                        ' and Description is looked up for column 1.
                        For Each TokenStr As String In LineParameters
                            lutpindex += 1
                            TokenStr = TokenStr.Trim
                            If TokenStr = "Tag" Then
                                TagColumnIndex = lutpindex
                            Else
                                ' A level above zero from ParseGroupColumnLevel marks a group
                                ' column. For such a column the level and the field name from
                                ' ParseGroupColumnProperty are stored under the column index
                                ' instead of a property mapping.
                                intGroupIndentation = ParseGroupColumnLevel(TokenStr)
                                If intGroupIndentation > 0 Then
                                    AllActiveTagGroupIndexes(lutpindex) = intGroupIndentation
                                    AllTagGroupFields(lutpindex) = ParseGroupColumnProperty(TokenStr)
                                Else
                                    ' Only tokens listed in m_CSVImportTagPropertyNames become
                                    ' property columns. Any other header text is dropped without
                                    ' an error, so a misspelt column is simply not imported.
                                    If m_CSVImportTagPropertyNames.ContainsKey(TokenStr) = True Then
                                        'If not in the hash then the field is not a known property name
                                        aCSVParamPropName = m_CSVImportTagPropertyNames.Item(TokenStr)
                                        'ParameterName, PropertyName
                                        '  ParameterName determines if the value is a Tag Value, Tag ValueTable, etc
                                        '  PropertyName Determines the Property Name of the Parameter that is being set.
                                        If CSVTagPropertyHash.ContainsKey(aCSVParamPropName.ParameterName) = True Then
                                            aColInfo = CSVTagPropertyHash.Item(aCSVParamPropName.ParameterName)
                                        Else
                                            ' The first column seen for a ParameterName creates
                                            ' its entry. Later columns with the same ParameterName
                                            ' add their property to that entry, so all of a
                                            ' parameter's properties are set in one call per row.
                                            aColInfo = New ClassCSVPropertiesAndColumnIndexes(aCSVParamPropName.ParameterName)
                                            CSVTagPropertyHash.Add(aCSVParamPropName.ParameterName, aColInfo)
                                        End If
                                        aColInfo.AddProperty(lutpindex, aCSVParamPropName.PropertyName)

                                    End If
                                End If
                            End If

                        Next

                        'Now, the header row has been processed.  CSVTagPropertyHash is a hash table with Keys of ParameterNames and entries of ClassCSVPropertiesAndColumnIndexes.

                        If TagColumnIndex < 0 Then
                            ' Without a Tag column nothing can be imported. The pending
                            ' confirmation is dropped and the method returns at once, which also
                            ' skips the batch flush at the end of the method.
                            If guidString <> "" Then
                                'Reset the Status for AddTags Confirmation that UI has asked for
                                SyncLock AddTagsConfirmations

                                    If AddTagsConfirmations.ContainsKey(guidString) = True Then
                                        AddTagsConfirmations.Remove(guidString)
                                    End If

                                End SyncLock
                            End If
                            ReturnStrings(0) = "Error"
                            ReturnStrings(1) = "No Tags were imported.  Tag column is required"
                            Return ReturnStrings
                        End If
                    Else
                        If SetWithValues = False Then
                            'Process the CSV string for each line to get fields put into a list
                            ' Note only an Unquoted separator is a field delimiter.
                            'Parse the string char by char
                            'All the space chars directly around a field-delimiter will be ignored
                            '  If a quote is found at the start of a field then discard the quote and collect until the closing quote.
                            '  Two quote characters inside a quoted field are collected as one quote.
                            '  Quotes next to a separator outside a quoted field are discarded.

                            Dim aFieldlist As New List(Of Object)
                            ' Runs a quote-aware scan of one data line. index is changed inside
                            ' the For loop to jump over a quoted field, which VB allows, and the
                            ' next pass continues after the new index.
                            Dim currentlineLength As Integer = HeaderLine.Length
                            Dim FieldString As String = ""
                            ' An empty line adds no list to CSVLines, so blank lines disappear
                            ' from the row numbering instead of failing the column check.
                            If currentlineLength > 0 Then
                                PrevQuoteComma = False
                                Try
                                    For index As Integer = 0 To currentlineLength - 1
                                        ' A position is a field boundary when it holds the
                                        ' separator, or when a quote opens the line at index 0.
                                        ' Because And binds tighter than Or, the test reads as
                                        ' separator Or (index = 0 And quote).
                                        If HeaderLine(index) = TokenString Or index = 0 And HeaderLine(index) = Chr(34) Then
                                            'Field separator found
                                            If index > 0 And PrevQuoteComma = False Then
                                                ' At a separator the collected text closes the
                                                ' previous field. At index 0 there is no previous
                                                ' field to add.
                                                aFieldlist.Add(FieldString.Trim)
                                            End If

                                            PrevQuoteComma = False
                                            FieldString = ""
                                            ' Quoted-field handling needs at least two characters
                                            ' after the boundary. Near the end of the line, the
                                            ' ElseIf below handles a trailing empty field instead.
                                            If index + 2 < currentlineLength Then
                                                ' A quote right after a separator, or a quote at
                                                ' index 0, opens a quoted field. index is moved past
                                                ' the opening quote, by 1 at the line start or by 2
                                                ' after a separator, so scanning starts on the first
                                                ' content character.
                                                If index > 0 And HeaderLine(index + 1) = Chr(34) Or index = 0 Then
                                                    'Start of a quoted field
                                                    ' If there is a start double quote then ignore it and the field name will start in the next index.
                                                    If index = 0 Then
                                                        index = index + 1
                                                    Else
                                                        index = index + 2
                                                    End If

                                                    ' quotescountaheadfield starts at 1 for the opening
                                                    ' quote. A quote followed by the separator closes
                                                    ' the field only when the count is even. For
                                                    ' example, "a"",b",C yields a",b and then C: the
                                                    ' quote before the inner comma is the third, so that
                                                    ' comma stays in the value.
                                                    Dim quotescountaheadfield As Integer = 1
                                                    Dim QuotedValueComma As Boolean = False
                                                    For scndx = index To currentlineLength - 1
                                                        If HeaderLine(scndx) = Chr(34) Then
                                                            'Embedded quote found
                                                            quotescountaheadfield += 1
                                                            ' A quote as the last character ends the line and
                                                            ' the field together. The field is added here and
                                                            ' index is moved to the end.
                                                            If scndx = currentlineLength - 1 Then
                                                                'This is the end of the line so close the element off.
                                                                aFieldlist.Add(FieldString.Trim)
                                                                FieldString = ""
                                                                index = scndx
                                                                Exit For
                                                            Else
                                                                ' This is the normal close of a quoted field. The
                                                                ' outer loop resumes on this closing quote and then
                                                                ' reaches the separator, which adds the collected
                                                                ' text.
                                                                If HeaderLine(scndx + 1) = TokenString And quotescountaheadfield Mod 2 = 0 Then
                                                                    index = scndx
                                                                    Exit For
                                                                End If
                                                            End If
                                                        End If
                                                        ' QuotedValueComma marks the current character as
                                                        ' the second of a doubled quote. It is dropped, so
                                                        ' "" inside a quoted field becomes one quote in the
                                                        ' value.
                                                        If QuotedValueComma = True Then
                                                            'Second quote of a doubled quote is skipped
                                                            QuotedValueComma = False
                                                        Else
                                                            FieldString = FieldString & HeaderLine(scndx)
                                                            Try
                                                                ' And evaluates both sides. When a quoted field has
                                                                ' no closing quote, the read of scndx + 1 on the
                                                                ' last character throws, and the catch records the
                                                                ' row number in ErrorRows while the line itself is
                                                                ' still kept.
                                                                If HeaderLine(scndx) = Chr(34) And HeaderLine(scndx + 1) = Chr(34) Then
                                                                    QuotedValueComma = True
                                                                End If
                                                            Catch ex As Exception
                                                                If ErrorRows.Length = 0 Then
                                                                    ErrorRows.Append((linindex + 1).ToString)
                                                                Else
                                                                    ErrorRows.Append(", " & (linindex + 1).ToString)
                                                                End If
                                                                QuotedValueComma = True
                                                            End Try

                                                        End If

                                                    Next scndx
                                                    If scndx = currentlineLength - 1 Then
                                                        index = scndx
                                                    End If
                                                End If
                                            ElseIf index = currentlineLength - 1 AndAlso FieldString.Length = 0 AndAlso aFieldlist.Count = fieldcount - 1 AndAlso HeaderLine(index) = TokenString Then
                                                'Special case when empty string is the last element in the row.
                                                aFieldlist.Add(FieldString.Trim)
                                                FieldString = ""
                                            End If
                                        Else
                                            'Not a field separator

                                            If index > 0 And index < currentlineLength - 1 Then
                                                'A quote next to a separator is the boundary of a quoted string and not a char to be embedded.
                                                If Not ((HeaderLine(index - 1) = TokenString Or HeaderLine(index + 1) = TokenString) And HeaderLine(index) = Chr(34)) Then
                                                    ' Outside a quoted field, a quote that touches a
                                                    ' separator is taken as a field boundary and
                                                    ' dropped. Any other character, including a quote in
                                                    ' the middle of unquoted text, is kept.
                                                    FieldString = FieldString & HeaderLine(index)
                                                End If
                                            ElseIf Not HeaderLine(index) = Chr(34) Then
                                                ' At the first and last positions only quotes are
                                                ' dropped, so a closing quote at the end of the line
                                                ' does not enter the value.
                                                FieldString = FieldString & HeaderLine(index)
                                            End If
                                        End If
                                    Next index
                                    'If the last element in the row is not empty then add the last field.
                                    If FieldString.Length > 0 Then
                                        ' A non-empty remainder is the last field. An empty
                                        ' remainder adds nothing here, so an empty last field
                                        ' appears only through the trailing-separator case above.
                                        aFieldlist.Add(FieldString.Trim)
                                        FieldString = ""
                                    End If

                                    ' The field list is added even when a quote error was logged
                                    ' for this line. The column-count check later decides whether
                                    ' the row is used.
                                    CSVLines.Add(aFieldlist)

                                Catch ex As Exception
                                    ' A parse exception drops the whole line. Later row numbers
                                    ' count positions in CSVLines, so after a dropped or blank
                                    ' line they no longer match file line numbers.
                                    ShowWarning = True
                                    If ErrorRows.Length = 0 Then
                                        ErrorRows.Append((linindex + 1).ToString)
                                    Else
                                        ErrorRows.Append(", " & (linindex + 1).ToString)
                                    End If
                                    ErrorRows.Append("Exception: " & ex.Message)
                                    If OASLogs.m_LogErrors Then OASLogs.LogError("**** Error CSV Import of Tags Exception: " & ex.Message)
                                End Try
                            End If
                        End If
                    End If
                Next lincnt
            End If

            'At this point, all of the elements from the CSV file are converted to lists.
            'Now, process the lists and parse the values into the tag parameter sets.

            Dim hasDataTobeCommitted As Boolean = False
            ' In value mode, whether anything is committed depends on the raw input size, and a
            ' non-REST call needs more than the header element. In string mode it depends on how
            ' many lines parsed.
            If SetWithValues = True Then
                If FromRESTAPI = True Then
                    If TagValues.GetLength(0) > 0 Then
                        hasDataTobeCommitted = True
                    End If
                Else
                    If TagValues.GetLength(0) > 1 Then
                        hasDataTobeCommitted = True
                    End If
                End If
            Else
                If CSVLines.Count > 0 Then
                    hasDataTobeCommitted = True
                End If
            End If

            If hasDataTobeCommitted = True Then

                m_LastIndexInProcessValuesMasterStep39 = 4

                Dim RemainingReportLength As Integer
                ' RemainingReportLength counts data rows only. The non-REST header at TagValues(0)
                ' is excluded, while each REST element is a complete header-plus-values pair.
                If SetWithValues = True Then
                    If FromRESTAPI = True Then
                        RemainingReportLength = TagValues.GetLength(0)
                    Else
                        RemainingReportLength = TagValues.GetLength(0) - 1
                    End If
                Else
                    RemainingReportLength = CSVLines.Count
                End If
                Dim LineValues() As Object = Nothing
                Dim LineStrings As List(Of Object) = Nothing
                For reportIndex As Integer = 0 To RemainingReportLength - 1
                    Dim lineTagName As String
                    If SetWithValues = True Then
                        If FromRESTAPI = True Then
                            ' A REST element is an array whose element 0 holds the header names
                            ' and element 1 the row values. The header is re-mapped for each
                            ' element, so elements with different columns can be mixed in one
                            ' call.
                            Dim TagValueElementArray() As Object = TagValues(reportIndex)
                            'Each REST element holds its own header names and its values
                            Dim TagParamElement As String() = TagValueElementArray(0)
                            fieldcount = TagParamElement.GetLength(0)
                            lutpindex = -1
                            TagColumnIndex = -1
                            ' CSVTagPropertyHash and TagColumnIndex are reset per element, so a
                            ' previous element's columns are not applied to this one.
                            CSVTagPropertyHash.Clear()
                            Dim intGroupIndentation As Integer

                            'Now, build the Property Name to Index in Line Hash where Property name is the Index to the column to find the row value
                            For Each TokenStr As String In TagParamElement
                                lutpindex += 1
                                TokenStr = TokenStr.Trim
                                If TokenStr = "Tag" Then
                                    TagColumnIndex = lutpindex
                                Else
                                    intGroupIndentation = ParseGroupColumnLevel(TokenStr)
                                    If intGroupIndentation > 0 Then
                                        AllActiveTagGroupIndexes(lutpindex) = intGroupIndentation
                                        AllTagGroupFields(lutpindex) = ParseGroupColumnProperty(TokenStr)
                                    Else
                                        If m_CSVImportTagPropertyNames.ContainsKey(TokenStr) = True Then
                                            'If not in the hash then the field is not a known property name
                                            aCSVParamPropName = m_CSVImportTagPropertyNames.Item(TokenStr)
                                            If CSVTagPropertyHash.ContainsKey(aCSVParamPropName.ParameterName) = True Then
                                                aColInfo = CSVTagPropertyHash.Item(aCSVParamPropName.ParameterName)
                                            Else
                                                aColInfo = New ClassCSVPropertiesAndColumnIndexes(aCSVParamPropName.ParameterName)
                                                CSVTagPropertyHash.Add(aCSVParamPropName.ParameterName, aColInfo)
                                            End If
                                            aColInfo.AddProperty(lutpindex, aCSVParamPropName.PropertyName)

                                        End If
                                    End If
                                End If
                            Next
                            ' An element without a Tag column gets no values, which is reported as
                            ' an error row below.
                            If TagColumnIndex > -1 Then
                                LineValues = TagValueElementArray(1)
                            Else
                                LineValues = Nothing
                            End If
                        Else
                            'NOT FROMRESTAPI
                            LineValues = TagValues(reportIndex + 1)
                        End If
                    Else
                        ' String mode takes the next parsed field list. Row numbers for it come
                        ' from linindex, its position in CSVLines plus one.
                        LineStrings = CSVLines(reportIndex)
                    End If
                    m_LastIndexInProcessValuesMasterStep39 = 5
                    ' ShowWarning is reset for each row. The property-conversion, driver-interface
                    ' and exception paths set it, and once it is True the row is not queued.
                    ShowWarning = False
                    ' In value mode a missing value array, such as a REST element without a Tag
                    ' column, marks the row as an error without advancing linindex.
                    If SetWithValues = True AndAlso LineValues Is Nothing Then
                        ShowWarning = True
                        If ErrorRows.Length = 0 Then
                            ErrorRows.Append((linindex + 1).ToString)
                        Else
                            ErrorRows.Append(", " & (linindex + 1).ToString)
                        End If
                    Else
                        Try
                            m_LastIndexInProcessValuesMasterStep39 = 6

                            If SetWithValues = True Then
                                ColumnCount = LineValues.GetLength(0)
                            Else
                                ColumnCount = LineStrings.Count
                            End If
                            ' linindex is advanced before any check, so it is the 1-based number
                            ' of this data row and becomes RowIndex of the queued
                            ' ClassTagAndParameterForSet.
                            linindex += 1
                            ' A row whose field count differs from the header is reported and
                            ' skipped. In string mode a missing trailing field or an extra
                            ' unquoted separator triggers this.
                            If ColumnCount <> fieldcount Then
                                If ErrorRows.Length = 0 Then
                                    ErrorRows.Append(linindex.ToString)
                                Else
                                    ErrorRows.Append(", " & linindex.ToString)
                                End If
                            Else
                                If SetWithValues = True Then
                                    lineTagName = LineValues(TagColumnIndex)
                                Else
                                    lineTagName = LineStrings(TagColumnIndex)
                                End If

                                ' The fully qualified name is split on '.'. The last segment is
                                ' the tag name and the segments before it form the group path.
                                Dim TagGroupItemSplit() As String = lineTagName.Split(".", StringSplitOptions.None)

                                'Only process the CSV line if the first group entry does not match the RemoteSCADAHostingStringUpperCase value
                                If TagGroupItemSplit.GetLength(0) < 1 Or TagGroupItemSplit(0).ToUpper = OASLDC.RemoteSCADAHostingStringUpperCase Then
                                    If ErrorRows.Length = 0 Then
                                        ErrorRows.Append(linindex.ToString)
                                    Else
                                        ErrorRows.Append(", " & linindex.ToString)
                                    End If
                                Else

                                    If TagGroupItemSplit.GetLength(0) > 1 Then
                                        sbGroupName.Length = 0
                                        sbGroupName.Append(lineTagName)
                                        lineTagName = TagGroupItemSplit(TagGroupItemSplit.GetLength(0) - 1)
                                        ' For example, "Plant.Line1.Temp" gives lineTagName
                                        ' "Temp". Removing its 4 characters plus the dot from
                                        ' index 16 - 4 - 1 = 11 leaves "Plant.Line1". A name
                                        ' without dots leaves the group empty, which later means
                                        ' BaseGroup.
                                        sbGroupName.Remove(sbGroupName.Length - lineTagName.Length - 1, lineTagName.Length + 1)
                                    Else
                                        sbGroupName.Length = 0
                                    End If

                                    'sbGroupName is just the Group Name without the tag name but with "." character delimeters.

                                    'If lineTagName is a driver interface tag, then confirm there is a Driver Interface Name entry in the CSV file
                                    'and check that the Driver Interface name is defined with the matching Driver Interface Type.

                                    m_LastIndexInProcessValuesMasterStep39 = 7
                                    ' TagGroupItemSplit is kept with the row so that missing
                                    ' groups can be created one level at a time when the tag is
                                    ' committed.
                                    Dim TagParameterElements As New ClassTagAndParameterForSet(lineTagName, sbGroupName.ToString, linindex, TagGroupItemSplit)

                                    'Set the Tag Group Data Blocks for extended group properties if they exist in the CSV import
                                    If AllActiveTagGroupIndexes.Count > 0 Then
                                        ' Group cells on this row are gathered by level. Each
                                        ' level gets one dictionary of field name to cell text, so
                                        ' several group columns at the same level describe one
                                        ' group.
                                        Dim GroupIndexesToBeProcessed As New Dictionary(Of Integer, Dictionary(Of String, String))
                                        For Each aGrpindx As Integer In AllActiveTagGroupIndexes.Keys
                                            ' Columns beyond this row's width are skipped. In
                                            ' value mode a Nothing cell becomes an empty string.
                                            If aGrpindx < ColumnCount Then
                                                Dim aGrpValue As String = ""
                                                If SetWithValues Then
                                                    If LineValues(aGrpindx) IsNot Nothing Then
                                                        aGrpValue = LineValues(aGrpindx)
                                                    End If
                                                Else
                                                    aGrpValue = LineStrings(aGrpindx)
                                                End If

                                                Dim aLeadingSpacesCount As Integer = AllActiveTagGroupIndexes(aGrpindx)
                                                If Not GroupIndexesToBeProcessed.ContainsKey(aLeadingSpacesCount) Then
                                                    GroupIndexesToBeProcessed.Add(aLeadingSpacesCount, New Dictionary(Of String, String))
                                                End If

                                                ' Assigning through Item overwrites, so if two
                                                ' columns at one level share a field name, the later
                                                ' column wins.
                                                GroupIndexesToBeProcessed(aLeadingSpacesCount).Item(AllTagGroupFields(aGrpindx)) = aGrpValue
                                            End If
                                        Next

                                        For Each aPathDepth As Integer In GroupIndexesToBeProcessed.Keys
                                            Dim adds As Dictionary(Of String, String) = GroupIndexesToBeProcessed(aPathDepth)
                                            Dim MyfqnString As String = ""
                                            ' Only a level whose "Path" field is non-empty after
                                            ' trimming yields a group block. Without a Path, the
                                            ' other group fields at that level are ignored.
                                            If adds.ContainsKey("Path") Then MyfqnString = adds.Item("Path").Trim
                                            If MyfqnString <> "" Then
                                                If TagGroupBlocks.ContainsKey(MyfqnString) = True Then
                                                    ' A path already recorded keeps its first block. A
                                                    ' later row whose block GroupCSVBlocksMatch judges
                                                    ' different is reported as conflicting, but the tag
                                                    ' on that row is still processed.
                                                    If GroupCSVBlocksMatch(TagGroupBlocks(MyfqnString), adds) = False Then
                                                        If ErrorRows.Length = 0 Then
                                                            ErrorRows.Append(linindex.ToString)
                                                        Else
                                                            ErrorRows.Append(", " & linindex.ToString)
                                                        End If
                                                        ErrorRows.Append(" Conflicting Tag Group data for '" & MyfqnString & "'")
                                                    End If

                                                Else
                                                    ' The same dictionary instance built for this row is
                                                    ' stored, and ApplyGroupCSVBlock receives it after
                                                    ' the tags are committed.
                                                    TagGroupBlocks.Add(MyfqnString, adds)
                                                End If
                                            End If
                                        Next

                                    End If

                                    ' Driver interface state is kept per row. The type comes from
                                    ' the Value parameter's ParameterSource and the instance name
                                    ' from its DriverInterface property. Both start empty, so a
                                    ' row without them is not treated as a driver interface tag.
                                    boolIsDriverInterfaceTag = False
                                    Dim csvDriverInterfaceInstancerNameString = ""
                                    Dim csvDriverInterfaceTypeName = ""

                                    m_LastIndexInProcessValuesMasterStep39 = 10

                                    Try
                                        ' For each mapped parameter, the row's cells are converted
                                        ' by property name and passed to SetValuesArray as
                                        ' parallel name and value arrays.
                                        For Each aColInfo In CSVTagPropertyHash.Values

                                            'Load up the Array of Property Values.
                                            Dim SetPropertiesArray(aColInfo.PropertyNames.Count - 1) As Object
                                            Dim PropertyNamesList As New List(Of String)
                                            Dim PropertyValueList As New List(Of Object)

                                            For valcnt As Integer = 0 To aColInfo.PropertyNames.Count - 1
                                                'Get the Column Index so that the column value can be grabbed from the Line
                                                Dim PropertyName As String = aColInfo.PropertyNames.Item(valcnt)
                                                Dim ColumnInd As Integer = aColInfo.ColumnIndexes.Item(valcnt)
                                                ' In value mode a Nothing cell leaves that property
                                                ' out, so it is not changed. In string mode every
                                                ' mapped column is sent, including empty strings.
                                                If SetWithValues = False OrElse LineValues(ColumnInd) IsNot Nothing Then
                                                    Select Case PropertyName

                                                        Case "ParameterSource"
                                                            Dim aFieldString As String
                                                            If SetWithValues = True Then
                                                                aFieldString = LineValues(ColumnInd)
                                                            Else
                                                                aFieldString = LineStrings(ColumnInd)
                                                            End If
                                                            If aColInfo.Parameter = "Value" Then
                                                                csvDriverInterfaceTypeName = aFieldString
                                                            End If

                                                            If aColInfo.Parameter = "Value" Then
                                                                Dim TypeName = aFieldString.ToUpper
                                                                ' The Value parameter's ParameterSource marks a
                                                                ' driver interface tag when it is one of the listed
                                                                ' type names, compared upper-case, or when it starts
                                                                ' with "UDI". That StartsWith test is case-sensitive
                                                                ' on the original text.
                                                                Select Case TypeName
                                                                    Case "MODBUS", "MTCONNECT", "BACNET", "ABLOGIX", "ABCLASSIC", "SIEMENS", "DATABASE", "MQTT", "SPARKPLUGB", "SPARKPLUG B", "KAFKA", "AWSIOTGATEWAY", "CANBUS", "OPCUA", "AZUREIOT", "GPIO", "OBIX", "SNMP"
                                                                        boolIsDriverInterfaceTag = True
                                                                    Case Else
                                                                        If aFieldString.StartsWith("UDI") = True Then
                                                                            boolIsDriverInterfaceTag = True
                                                                        End If
                                                                End Select
                                                            End If
                                                            SetPropertiesArray(valcnt) = aFieldString

                                                        Case "OPCUpdateRate"
                                                            Try
                                                                If SetWithValues = True Then
                                                                    SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                                Else
                                                                    If LineStrings(ColumnInd).GetType Is GetType(String) Then
                                                                        If CType(LineStrings(ColumnInd), String).Contains(".") Then
                                                                            ' Text containing '.' is parsed with culture 1033
                                                                            ' (en-US), where '.' is the decimal point, so "0.5"
                                                                            ' reads as 0.5 under any system culture. Text
                                                                            ' without '.' uses the current culture.
                                                                            Dim CSVNumberProvider As New System.Globalization.CultureInfo(1033, True)
                                                                            SetPropertiesArray(valcnt) = Convert.ToDouble(LineStrings(ColumnInd), CSVNumberProvider)
                                                                        Else
                                                                            SetPropertiesArray(valcnt) = Convert.ToDouble(LineStrings(ColumnInd))
                                                                        End If
                                                                    Else
                                                                        SetPropertiesArray(valcnt) = Convert.ToDouble(LineStrings(ColumnInd))
                                                                    End If

                                                                End If
                                                            Catch ex As Exception
                                                                ' Any update rate that fails to convert falls back
                                                                ' to 1.0 instead of failing the row.
                                                                SetPropertiesArray(valcnt) = 1.0
                                                            End Try

                                                        Case "SetAlarmText"
                                                            Dim enumtype As String
                                                            If SetWithValues = True Then
                                                                enumtype = LineValues(ColumnInd)
                                                            Else
                                                                enumtype = LineStrings(ColumnInd)
                                                            End If
                                                            ' "1" and the names Preset, Overwrite, Append and
                                                            ' Calculation, in any case, select the enum value.
                                                            ' Anything else, including an empty cell, becomes
                                                            ' None.
                                                            If enumtype = "1" Then
                                                                SetPropertiesArray(valcnt) = ClassParameter.SetAlarmTextTypes.Overwrite
                                                            Else
                                                                If enumtype.ToUpper = "PRESET" Then
                                                                    SetPropertiesArray(valcnt) = ClassParameter.SetAlarmTextTypes.Preset
                                                                ElseIf enumtype.ToUpper = "OVERWRITE" Then
                                                                    SetPropertiesArray(valcnt) = ClassParameter.SetAlarmTextTypes.Overwrite
                                                                ElseIf enumtype.ToUpper = "APPEND" Then
                                                                    SetPropertiesArray(valcnt) = ClassParameter.SetAlarmTextTypes.Append
                                                                ElseIf enumtype.ToUpper = "CALCULATION" Then
                                                                    SetPropertiesArray(valcnt) = ClassParameter.SetAlarmTextTypes.Calculation
                                                                Else
                                                                    SetPropertiesArray(valcnt) = ClassParameter.SetAlarmTextTypes.None
                                                                End If
                                                            End If

                                                        Case "DateRangeDisableStart", "DateRangeDisableEnd"
                                                            If SetWithValues = True Then
                                                                SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                            Else
                                                                Try
                                                                    ' Dates are parsed with the current culture. Text
                                                                    ' that cannot be parsed becomes DateTime.MinValue
                                                                    ' instead of failing the row.
                                                                    SetPropertiesArray(valcnt) = Convert.ToDateTime(LineStrings(ColumnInd))
                                                                Catch ex As Exception
                                                                    SetPropertiesArray(valcnt) = DateTime.MinValue
                                                                End Try

                                                            End If

                                                        Case "EnumeratedIndex"
                                                            If SetWithValues = True Then
                                                                SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                            Else
                                                                ' String mode converts the cell to an integer array
                                                                ' with GetIntArrayFromString. Value mode passes the
                                                                ' cell as given.
                                                                SetPropertiesArray(valcnt) = GetIntArrayFromString(LineStrings(ColumnInd))
                                                            End If

                                                        Case "OPCEnumeratedValues"
                                                            If SetWithValues = True Then
                                                                SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                            Else
                                                                ' String mode converts the cell to a string array
                                                                ' with GetStringArrayFromString. Value mode passes
                                                                ' the cell as given.
                                                                SetPropertiesArray(valcnt) = GetStringArrayFromString(LineStrings(ColumnInd))
                                                            End If

                                                        Case "ROCAlarmType"
                                                            Dim enumtype As String
                                                            If SetWithValues = True Then
                                                                enumtype = LineValues(ColumnInd)
                                                            Else
                                                                enumtype = LineStrings(ColumnInd)
                                                            End If
                                                            ' Matching is case-insensitive. Unrecognised text
                                                            ' defaults to NegativeAndPositive, the same result
                                                            ' as the explicit name.
                                                            If enumtype.ToUpper = "NEGATIVEANDPOSITIVE" Then
                                                                SetPropertiesArray(valcnt) = ClassParameter.ROCAlarmTypes.NegativeAndPositive
                                                            Else
                                                                If enumtype.ToUpper = "NEGATIVEONLY" Then
                                                                    SetPropertiesArray(valcnt) = ClassParameter.ROCAlarmTypes.NegativeOnly
                                                                Else
                                                                    If enumtype.ToUpper = "POSITIVEONLY" Then
                                                                        SetPropertiesArray(valcnt) = ClassParameter.ROCAlarmTypes.PositiveOnly
                                                                    Else
                                                                        SetPropertiesArray(valcnt) = ClassParameter.ROCAlarmTypes.NegativeAndPositive
                                                                    End If
                                                                End If
                                                            End If

                                                        Case "DriverInterface"

                                                            ' Only the Value parameter's DriverInterface gives
                                                            ' the instance name checked below. The cell is
                                                            ' stored as the property in every case.
                                                            If aColInfo.Parameter = "Value" Then
                                                                If SetWithValues = True Then
                                                                    csvDriverInterfaceInstancerNameString = LineValues(ColumnInd)
                                                                Else
                                                                    csvDriverInterfaceInstancerNameString = LineStrings(ColumnInd)
                                                                End If
                                                            End If

                                                            If SetWithValues = True Then
                                                                SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                            Else
                                                                SetPropertiesArray(valcnt) = LineStrings(ColumnInd)
                                                            End If

                                                        Case "KeysAndTags"
                                                            If SetWithValues = True Then
                                                                SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                            Else
                                                                Dim delimited As String
                                                                delimited = LineStrings(ColumnInd)
                                                                If delimited <> "" Then
                                                                    ' KeysAndTags entries are separated by " ; " with
                                                                    ' the spaces included, so "a ; b" gives two entries
                                                                    ' but "a;b" stays one. An empty cell sends Nothing.
                                                                    Dim parsed As String() = delimited.Split(New String() {" ; "}, StringSplitOptions.None)
                                                                    SetPropertiesArray(valcnt) = parsed
                                                                Else
                                                                    SetPropertiesArray(valcnt) = Nothing
                                                                End If
                                                            End If

                                                        Case Else
                                                            If SetWithValues = True Then
                                                                SetPropertiesArray(valcnt) = LineValues(ColumnInd)
                                                            Else
                                                                SetPropertiesArray(valcnt) = LineStrings(ColumnInd)
                                                            End If
                                                    End Select

                                                    'now store the property name value pairs for the current line in the CSV
                                                    PropertyNamesList.Add(PropertyName)
                                                    ' The names list and the values list stay aligned
                                                    ' because both are appended only for properties that
                                                    ' were not skipped.
                                                    PropertyValueList.Add(SetPropertiesArray(valcnt))

                                                End If
                                            Next
                                            ' The parameter gets only the properties that survived
                                            ' the skip test. A parameter with every cell skipped
                                            ' is still passed, with empty arrays.
                                            TagParameterElements.SetValuesArray(aColInfo.Parameter, PropertyNamesList.ToArray, PropertyValueList.ToArray)

                                        Next

                                    Catch ex As Exception
                                        ' A conversion exception in any parameter marks the row.
                                        ' Parameters handled before it stay stored in
                                        ' TagParameterElements, but the row is not queued.
                                        ShowWarning = True
                                        If ErrorRows.Length = 0 Then
                                            ErrorRows.Append(linindex.ToString)
                                        Else
                                            ErrorRows.Append(", " & linindex.ToString)
                                        End If
                                        ErrorRows.Append("Exception: " & ex.Message)
                                        If OASLogs.m_LogErrors Then OASLogs.LogError("**** Error CSV Import of Tags Exception: " & ex.Message)
                                    End Try
                                    If ShowWarning = False Then
                                        Try
                                            boolValidDriverInterface = True
                                            ' A driver interface tag is rejected for a blank
                                            ' instance name, a name whose configured type differs
                                            ' from the CSV type, or a name missing from
                                            ' allInterfaceHash.
                                            If boolIsDriverInterfaceTag = True Then
                                                If csvDriverInterfaceInstancerNameString = "" Then
                                                    boolValidDriverInterface = False
                                                    ShowWarning = True
                                                    If ErrorRows.Length = 0 Then
                                                        ErrorRows.Append(linindex.ToString)
                                                    Else
                                                        ErrorRows.Append(", " & linindex.ToString)
                                                    End If
                                                    ErrorRows.Append(" Driver Interface is blank")
                                                ElseIf allInterfaceHash.ContainsKey(csvDriverInterfaceInstancerNameString) Then
                                                    ' The type comparison is exact and case-sensitive.
                                                    ' For example, a configured type "Modbus" against
                                                    ' CSV text "MODBUS" rejects the row.
                                                    If CStr(allInterfaceHash(csvDriverInterfaceInstancerNameString)) <> csvDriverInterfaceTypeName Then
                                                        boolValidDriverInterface = False
                                                        ShowWarning = True
                                                        If ErrorRows.Length = 0 Then
                                                            ErrorRows.Append(linindex.ToString)
                                                        Else
                                                            ErrorRows.Append(", " & linindex.ToString)
                                                        End If
                                                        ErrorRows.Append(" Driver Interface Name does not match Driver Interface Type")
                                                    End If
                                                Else
                                                    boolValidDriverInterface = False
                                                    ShowWarning = True
                                                    If ErrorRows.Length = 0 Then
                                                        ErrorRows.Append(linindex.ToString)
                                                    Else
                                                        ErrorRows.Append(", " & linindex.ToString)
                                                    End If
                                                    ErrorRows.Append(" Driver Interface does is not defined")
                                                End If
                                            End If
                                            m_LastIndexInProcessValuesMasterStep39 = 11
                                            ' Rows that are not driver interface tags keep
                                            ' boolValidDriverInterface True and are queued here.
                                            If boolValidDriverInterface = True Then
                                                NewCSVTagsToAdd.Add(TagParameterElements)
                                            End If
                                        Catch ex As Exception
                                            ShowWarning = True
                                            If ErrorRows.Length = 0 Then
                                                ErrorRows.Append(linindex.ToString)
                                            Else
                                                ErrorRows.Append(", " & linindex.ToString)
                                            End If
                                            ErrorRows.Append("Exception: " & ex.Message)
                                            If OASLogs.m_LogErrors Then OASLogs.LogError("**** Error CSV Import of Tags Exception: " & ex.Message)
                                        End Try
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ShowWarning = True
                            If ErrorRows.Length = 0 Then
                                ErrorRows.Append((linindex + 1).ToString)
                            Else
                                ErrorRows.Append(", " & (linindex + 1).ToString)
                            End If
                            ErrorRows.Append("Exception: " & ex.Message)
                            If OASLogs.m_LogErrors Then OASLogs.LogError("**** Error CSV Import of Tags Exception: " & ex.Message)
                        End Try
                    End If
                Next
            End If

            'Add all of the collected tags and set their parameter values here

            Dim numGoodCSVLines As Integer = 0
            Dim numGoodCSVLineTagUpdates As Integer = 0
            ' The commit phase runs only when at least one row was queued, so flags, events and
            ' group blocks are untouched when nothing is committed.
            If NewCSVTagsToAdd.Count > 0 Then
                TagCSVImportRequestForProcessAllClientRawValues = True
                ' After TagCSVImportRequestForProcessAllClientRawValues is raised, the code waits
                ' up to 10000 ms for m_Ev_CSVImpAllSet. The result is not checked, so the commit
                ' also goes ahead after a timeout. Reset re-arms the event for the next import.
                m_Ev_CSVImpAllSet.Wait(10000)
                m_Ev_CSVImpAllSet.Reset()
                Dim utcnow As DateTime
                ' One timestamp, UTC or local according to TimeStampIsUTC, is taken once and used
                ' for every parameter set in this import.
                If TimeStampIsUTC = True Then
                    utcnow = DateTime.UtcNow
                Else
                    utcnow = DateTime.Now
                End If


                For Each aClientTagInitParams As ClassTagAndParameterForSet In NewCSVTagsToAdd
                    Try
                        Dim aRefGroup As ClassGroup
                        ' An empty ReferenceGroup means the base group. Otherwise the dotted path
                        ' is resolved from BaseGroup.
                        If aClientTagInitParams.ReferenceGroup = "" Then
                            aRefGroup = BaseGroup
                        Else
                            aRefGroup = OASTagGroups.GetGroupFromBase(aClientTagInitParams.ReferenceGroup)
                        End If
                        Dim aExistingClientTag As ClassTag = Nothing
                        Dim wasAdded As Boolean = False
                        ' A path that does not exist yet is built from BaseGroup one segment at a
                        ' time, adding each missing group. The last split element is the tag name,
                        ' hence the - 2 bound: Plant.Line1.Temp visits Plant and then Line1. No
                        ' tag lookup happens in this branch, so the tag is treated as new.
                        If aRefGroup Is Nothing Then
                            Dim newGroup As ClassGroup = BaseGroup
                            For index As Integer = 0 To aClientTagInitParams.GroupNamesParseArray.GetLength(0) - 2
                                aRefGroup = newGroup.GetGroup(aClientTagInitParams.GroupNamesParseArray(index))
                                If aRefGroup Is Nothing Then
                                    newGroup.AddGroup(aClientTagInitParams.GroupNamesParseArray(index))
                                    aRefGroup = newGroup.GetGroup(aClientTagInitParams.GroupNamesParseArray(index))
                                    ' If a group cannot be created, aRefGroup stays Nothing. The
                                    ' add is then skipped and the row is reported as not added.
                                    If aRefGroup Is Nothing Then
                                        Exit For
                                    End If
                                End If
                                newGroup = aRefGroup
                            Next
                        Else
                            ' A GetTag failure is treated as tag not found, so the row goes on to
                            ' creation.
                            Try
                                aExistingClientTag = aRefGroup.GetTag(aClientTagInitParams.TagName)
                            Catch exCstg As Exception
                                aExistingClientTag = Nothing
                            End Try
                        End If
                        m_LastIndexInProcessValuesMasterStep39 = 8
                        If aExistingClientTag Is Nothing AndAlso Not aRefGroup Is Nothing Then
                            m_LastIndexInProcessValuesMasterStep39 = 9
                            'Create a new tag
                            Dim AddStatus() As String = SecureAddTag(SecUserName, SecPasswordEncrypted, aClientTagInitParams.TagName, aClientTagInitParams.ReferenceGroup, True, localMasterOverride)
                            ' A failed SecureAddTag is reported only when IgnoreTagCSVImportErrors
                            ' is False. In both cases the tag is looked up again, so a tag that
                            ' exists despite the failure status still counts as added.
                            If AddStatus(0) <> "Success" And IgnoreTagCSVImportErrors = False Then
                                If ErrorRows.Length = 0 Then
                                    ErrorRows.Append((aClientTagInitParams.RowIndex + 1).ToString)
                                Else
                                    ErrorRows.Append(", " & (aClientTagInitParams.RowIndex + 1).ToString)
                                End If
                                ErrorRows.Append(" " & AddStatus(1))
                                aExistingClientTag = Nothing
                            End If
                            aExistingClientTag = aRefGroup.GetTag(aClientTagInitParams.TagName)
                            If Not aExistingClientTag Is Nothing Then
                                ' numGoodCSVLines counts tags created by this import. wasAdded
                                ' keeps those tags out of the update count.
                                numGoodCSVLines += 1
                                wasAdded = True
                            End If
                        End If

                        ' This branch is reached when the group or the tag could not be obtained,
                        ' and the row is reported with its RowIndex.
                        If aExistingClientTag Is Nothing Then
                            'Unable To Add Tag

                            If ErrorRows.Length = 0 Then
                                ErrorRows.Append(aClientTagInitParams.RowIndex.ToString)
                            Else
                                ErrorRows.Append(", " & aClientTagInitParams.RowIndex.ToString)
                            End If
                        Else
                            ' All parameters of the row are applied in one call with the shared
                            ' timestamp. The failure text in the second element is reported unless
                            ' IgnoreTagCSVImportErrors is True.
                            Dim SetStatus() As String = localSetTag_Parameter_ValuesProcessVersion2(aClientTagInitParams.TagName, aClientTagInitParams.ReferenceGroup, aClientTagInitParams.GetParameterWithPropertiesAndValues, 1, True, utcnow)
                            If SetStatus(0) <> "Success" And IgnoreTagCSVImportErrors = False Then
                                If ErrorRows.Length = 0 Then
                                    ErrorRows.Append((aClientTagInitParams.RowIndex + 1).ToString)
                                Else
                                    ErrorRows.Append(", " & (aClientTagInitParams.RowIndex + 1).ToString)
                                End If
                                ErrorRows.Append(" " & SetStatus(1))
                            End If
                            ' A tag that already existed counts as updated once its parameters
                            ' were sent, whether or not the set call returned Success.
                            If wasAdded = False Then
                                numGoodCSVLineTagUpdates += 1
                            End If
                        End If

                    Catch ex As Exception
                        ' An exception on one queued tag is recorded against its row, and the
                        ' remaining tags are still committed.
                        ShowWarning = True
                        If ErrorRows.Length = 0 Then
                            ErrorRows.Append((aClientTagInitParams.RowIndex + 1).ToString)
                        Else
                            ErrorRows.Append(", " & (aClientTagInitParams.RowIndex + 1).ToString)
                        End If
                        ErrorRows.Append("Exception: " & ex.Message)
                        If OASLogs.m_LogErrors Then OASLogs.LogError("**** Error CSV Import of Tags Exception: " & ex.Message)
                    End Try

                Next

                ' Group blocks are applied after all tag rows, and only when at least one row was
                ' queued, since this step sits inside the commit branch.
                If TagGroupBlocks.Count > 0 Then
                    'Sort the group paths by depth so the highest groups in the tree hierarchy are applied first
                    Dim BlockGroupPaths As New List(Of String)
                    For Each GroupPath As String In TagGroupBlocks.Keys
                        BlockGroupPaths.Add(GroupPath)
                    Next
                    BlockGroupPaths.Sort(AddressOf CompareGroupPathDepth)
                    For Each GroupPath As String In BlockGroupPaths
                        ' ApplyGroupCSVBlock returns an empty string on success. Any other text is
                        ' appended to ErrorRows as it is.
                        Dim zzstr As String = ApplyGroupCSVBlock(SecUserName, SecPasswordEncrypted, GroupPath, TagGroupBlocks(GroupPath))
                        If zzstr <> "" Then
                            If ErrorRows.Length = 0 Then
                                ErrorRows.Append(zzstr)
                            Else
                                ErrorRows.Append(", " & zzstr)
                            End If
                        End If
                    Next
                End If

                TagCSVImportRequestForProcessAllClientRawValues = False
                OKToTagCSVImportForProcessAllClientRawValues = False
                ' Both request flags are lowered and m_Ev_CSVImpAllClr is signalled, which ends
                ' the window opened before the commit. The outer catch does the same, so an
                ' exception does not leave the flags raised.
                m_Ev_CSVImpAllClr.Set()

            End If
            m_LastIndexInProcessValuesMasterStep39 = 30
            ' For example, 3 created and 2 updated gives "3 Tags Added 2 Tags Updated". The
            ' initial text in ReturnString is replaced on every path that reaches here.
            ReturnString = numGoodCSVLines.ToString & " Tags Added " & numGoodCSVLineTagUpdates.ToString & " Tags Updated"
            If OASLogs.m_LogTransactionsTagConfig Then OASLogs.LogTransaction("Finished CSV Import of Tags " & ReturnString)
            ' If no tag was created, the confirmation entry for guidString is removed here.
            ' Otherwise it is left for the driver interface step below.
            If numGoodCSVLines < 1 AndAlso guidString <> "" Then
                'Reset the Status for AddTags Confirmation that UI has asked for
                SyncLock AddTagsConfirmations

                    If AddTagsConfirmations.ContainsKey(guidString) = True Then
                        AddTagsConfirmations.Remove(guidString)
                    End If

                End SyncLock
            End If
            ' Any entry in ErrorRows makes the status Error, even when tags were added. The
            ' summary is appended after the row list.
            If ErrorRows.Length = 0 Then
                ReturnStrings(0) = "Success"
                ReturnStrings(1) = ReturnString
            Else
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Errors in Rows:" & ErrorRows.ToString & vbCrLf & ReturnString
            End If

        Catch ex As Exception
            ' A failure anywhere above lowers the flags, signals m_Ev_CSVImpAllClr, logs the
            ' message and returns it as an Error result.
            TagCSVImportRequestForProcessAllClientRawValues = False
            OKToTagCSVImportForProcessAllClientRawValues = False
            m_Ev_CSVImpAllClr.Set()
            If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessCSVImport: Main Exception in CSV Import" & vbCrLf & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Main Exception in CSV Import" & vbCrLf & ex.Message
        End Try
        ' The shared ..._ListFromCSVImport batches are flushed after the normal path and after the
        ' outer catch, but not after the missing-Tag-column return. Any exception here is
        ' discarded, leaving ReturnStrings as it was.
        Try

            'commit clients strings for all the commit removes and adds that need to be done.
            If m_RemoveDriverInterfaceTags_ListFromCSVImport.Count > 0 Then
                ' Removals are sent before additions. Each batch list is cleared after its call,
                ' so the next import starts with empty lists.
                Call OASDrivers.RemoveDriverInterfaceTags(m_RemoveDriverInterfaceTags_ListFromCSVImport.ToArray)
                m_RemoveDriverInterfaceTags_ListFromCSVImport.Clear()
            End If

            If m_AddDriverInterfaceTags_SendTagNames_ListFromCSVImport.Count > 0 Then
                ' Driver interface tag additions are sent as three parallel arrays (names,
                ' reference groups and parameter type strings) together with guidString.
                OASDrivers.AddDriverInterfaceTags(m_AddDriverInterfaceTags_SendTagNames_ListFromCSVImport.ToArray, m_AddDriverInterfaceTags_ReferenceGroups_ListFromCSVImport.ToArray, m_AddDriverInterfaceTags_ParameterTypeStrings_ListFromCSVImport.ToArray, False, guidString, False)
                m_AddDriverInterfaceTags_SendTagNames_ListFromCSVImport.Clear()
                m_AddDriverInterfaceTags_ReferenceGroups_ListFromCSVImport.Clear()
                m_AddDriverInterfaceTags_ParameterTypeStrings_ListFromCSVImport.Clear()
            Else
                ' With no driver interface additions to send, the confirmation for guidString is
                ' removed here instead.
                If guidString <> "" Then
                    'Reset the Status for AddTags Confirmation that UI has asked for
                    SyncLock AddTagsConfirmations

                        If AddTagsConfirmations.ContainsKey(guidString) = True Then
                            AddTagsConfirmations.Remove(guidString)
                        End If

                    End SyncLock
                End If


            End If

            ' UDP client tags are sent as four parallel arrays. The count test uses only the
            ' source-tag list, so all four lists are read as having matching lengths.
            If m_AddUDPClientTags_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASUDPReceive.AddUDPClientTags(m_AddUDPClientTags_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddUDPClientTags_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddUDPClientTags_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddUDPClientTags_ClientTagSourceTags_ListFromCSVImport.ToArray, True)
                m_AddUDPClientTags_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddUDPClientTags_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddUDPClientTags_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddUDPClientTags_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            ' Each client-tag batch below has the same four parallel lists and differs only in the
            ' ClientTagValueUpdateType passed, which here is IsTargetTag.
            If m_AddClientTags_TargetTagAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TargetTagAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TargetTagAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TargetTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TargetTagAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.IsTargetTag)
                m_AddClientTags_TargetTagAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TargetTagAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TargetTagAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TargetTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            ' This batch follows the same pattern with update type None.
            If m_AddClientTags_TagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.None)
                m_AddClientTags_TagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            ' Calculation-tag items use CalcTagsAdded, and set-alarm-text calculation items use
            ' their own lists with SetAlarmTextCalcTagsAdded.
            If m_AddClientTags_CalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_CalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_CalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_CalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_CalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.CalcTagsAdded)
                m_AddClientTags_CalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_CalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_CalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_CalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded)
                m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            If m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.SetAlarmText)
                m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.ResetTimeOnAndCount)
                m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            ' The three totalizer batches (active, gain and reset) are sent separately, each with
            ' its own update type.
            If m_AddClientTags_TagClientTotal_Active_Tag_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientTotal_Active_Tag_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Active_Tag_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Active_Tag_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Active_Tag_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.Total_Active_By_Tag)
                m_AddClientTags_TagClientTotal_Active_Tag_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Active_Tag_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Active_Tag_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Active_Tag_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.Total_Gain_By_Tag)
                m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            If m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.Total_Reset_By_Tag)
                m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientTableNameItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientTableNameItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTableNameItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTableNameItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientTableNameItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.TableName)
                m_AddClientTags_TagClientTableNameItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTableNameItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTableNameItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientTableNameItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientWhereStringItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientWhereStringItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientWhereStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientWhereStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientWhereStringItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.WhereString)
                m_AddClientTags_TagClientWhereStringItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientWhereStringItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientWhereStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientWhereStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.OrderByString)
                m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.IsOPCEnableCommTag)
                m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag)
                m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            If m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.IsQualityStatsResetByTag)
                m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_AlarmEnableWithTagAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_AlarmEnableWithTagAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_AlarmEnableWithTagAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_AlarmEnableWithTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_AlarmEnableWithTagAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.AlarmEnableWithTag)
                m_AddClientTags_AlarmEnableWithTagAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_AlarmEnableWithTagAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_AlarmEnableWithTagAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_AlarmEnableWithTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            If m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.ExecuteDeviceRead)
                m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If

            ' Driver interface device-read items share ClientTagValueUpdateType.ExecuteDeviceRead
            ' with the batch above but keep their own lists.
            If m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.ExecuteDeviceRead)
                m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            If m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagSourceTags_ListFromCSVImport.Count > 0 Then
                OASClientTags.AddClientTags(m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagTargetTags_ListFromCSVImport.ToArray, m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagReferenceGroups_ListFromCSVImport.ToArray, m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagParameterTypeStrings_ListFromCSVImport.ToArray, m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagSourceTags_ListFromCSVImport.ToArray, True, OASClientTags.ClientTagValueUpdateType.SourceTagValueForBadQuality)
                m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagSourceTags_ListFromCSVImport.Clear()
                m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagTargetTags_ListFromCSVImport.Clear()
                m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagReferenceGroups_ListFromCSVImport.Clear()
                m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagParameterTypeStrings_ListFromCSVImport.Clear()
            End If


            ' The refresh list is sent last, after every client-tag batch, with False as the
            ' second argument.
            If m_AllClientTags_RefreshAllClientTagData_ListFromCSVImport.Count > 0 Then
                OASClientTags.AllClientTags.RefreshAllClientTagData(m_AllClientTags_RefreshAllClientTagData_ListFromCSVImport.ToArray, False)
                m_AllClientTags_RefreshAllClientTagData_ListFromCSVImport.Clear()
            End If

        Catch ex As Exception

        End Try


        ' Both paths that reach here leave both elements of ReturnStrings filled: the normal
        ' completion and the outer catch.
        Return ReturnStrings
    End Function
End Class
