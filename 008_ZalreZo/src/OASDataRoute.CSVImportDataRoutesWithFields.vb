' Imports data route groups and the field rows attached to each route from CSV text.
' localCSVImportDataRoutesWithFieldsProcess first passes the route lines to
' localCSVImportDataRoutesProcess. Then, for each named route that DataRoutes.GetDataRoute finds,
' it parses that route's CSV rows into ClassDataRouteField objects and hands them to the route.
' SecureCSVImportDataRoutes checks two permissions before calling localCSVImportDataRoutes. That
' method either runs the import at once or posts it to m_DataRouteConfigQueue and waits for the
' matching reply in m_DataRouteConfigResponses. Failures come back as a two-element array whose
' first element is "Error".
Imports ZalreZo.OASDataRoute
Imports BrilaRel


Partial Class OASDataRoute


#Region " Data Routes "

    ''' <summary>
    ''' Input comes in one of two layouts. With UseProtobuf, route lines come from CSVDBStrings and
    ''' each field group is a CSVDBFields entry holding a route name and its CSV lines. Otherwise
    ''' Values(0) holds the route lines and the following elements come in pairs of route name then
    ''' CSV line array. The return value is whatever the route import returned, or an error array if
    ''' an exception escapes.
    ''' </summary>
    Private Shared Function localCSVImportDataRoutesWithFieldsProcess(Values() As Object, locCSV_DataRoutes_With_Fields As CSV_DB_With_Fields, UseProtobuf As Boolean) As String()
        '  This function imports the exported data of a Data Route Group from a CSV file.  
        '  It does not make overwrite of existing data routes or tags within those data routes.  
        '  If item is found, it will be ignored.
        Try
            Dim testData() As String

            ' The route lines are picked from the same layout that is later used for the field
            ' groups, so both parts of the input must use one layout.
            If UseProtobuf Then
                testData = locCSV_DataRoutes_With_Fields.CSVDBStrings
            Else
                testData = Values(0)
            End If
            ' The route import runs before any field is attached. Its result is what the method
            ' returns, whatever happens to the field groups.
            Dim results() As String = localCSVImportDataRoutesProcess(testData)

            'Continue only if we have a Route that Exists in the database.
            'and complete record to add to this Route

            Dim locRoute As ClassDataRoute

            Dim sPrimaryKey As String
            Dim PrimaryKeys() As String
            Dim columnNames() As String
            Dim FieldsLength As Integer

            Dim locError As String

            'Get the attached data fields for this datamember type if it exists
            Dim myFields As New List(Of Object)

            If UseProtobuf Then
                FieldsLength = locCSV_DataRoutes_With_Fields.CSVDBFields.Length
            Else
                ' Values(0) holds the route lines, so the rest of the array counts pairs. For
                ' example, Values of length 5 gives (5 - 1) / 2 = 2 groups, read from indices 1,2
                ' and 3,4.
                FieldsLength = (Values.GetLength(0) - 1) / 2
            End If

            If FieldsLength > 0 Then
                Dim rowLen As Integer
                Dim rowValue As String
                Dim y As Integer

                For x = 0 To FieldsLength - 1
                    If UseProtobuf Then
                        sPrimaryKey = locCSV_DataRoutes_With_Fields.CSVDBFields(x).DBName
                        columnNames = locCSV_DataRoutes_With_Fields.CSVDBFields(x).CSVStrings
                    Else
                        ' Pair x sits at x * 2 + 1 and x * 2 + 2. For example, x = 1 reads the
                        ' route name from Values(3) and its CSV lines from Values(4).
                        sPrimaryKey = Values(x * 2 + 1)
                        columnNames = Values(x * 2 + 2)
                    End If

                    'get columnNames() as string.  This has the names of the columns in the csv file that need to be read to fill the values

                    locRoute = Nothing
                    Try
                        ' A lookup that throws is treated like a missing route, so that group is
                        ' skipped rather than ending the whole import.
                        locRoute = DataRoutes.GetDataRoute(sPrimaryKey)
                    Catch ex As Exception
                        locRoute = Nothing
                    End Try

                    If locRoute IsNot Nothing Then
                        'This data route exists add the subtag to it from the csv file.

                        Try
                            Const FieldDelimiter = ","
                            Dim CSVFieldDelimiter As String = ","
                            ' Element 0 of the line array is the header row; every later element
                            ' is a data row.
                            Dim testRowValue As String = columnNames(0) 'This should be Destination Tag,Source Tag ...

                            ' The delimiter is taken to be the character right after "Destination
                            ' Tag", which is 15 characters long. For example, a header
                            ' "Destination Tag;Use Source Tag" gives ';'. A header that ends with
                            ' "Destination Tag" keeps the default ','.
                            rowLen = testRowValue.IndexOf("Destination Tag")

                            If rowLen >= 0 Then
                                If testRowValue.Length > rowLen + 15 Then
                                    CSVFieldDelimiter = testRowValue.Substring(rowLen + 15, 1)
                                End If
                            End If

                            Dim CSVFieldNames() As String = testRowValue.Split(CSVFieldDelimiter)
                            Dim DestTagIndex As Integer = -1
                            Dim UseSourceTagIndex As Integer = -1
                            Dim SourceTagIndex As Integer = -1
                            Dim SourceDataTypeIndex As Integer = -1
                            Dim SourceValueTypeIndex As Integer = -1
                            Dim DelayTimeIndex As Integer = -1
                            Dim rowIndex As Integer
                            ' NumberOfChecks counts the recognised header columns. The parser uses
                            ' it to decide when a trailing delimiter ends with an empty last
                            ' field.
                            Dim NumberOfChecks As Integer = 0
                            Dim sDestinationTag As String
                            Dim bUseSourceTag As Boolean
                            Dim sSourceTag As String
                            Dim typSourceValueDataType As ClassOASProperties.RouteDataTypes
                            Dim sSourceValue As String
                            Dim iDT As Integer
                            Dim TableAdded As Boolean
                            ' Rows are keyed on destination tag plus delay time, so only the first
                            ' row for each such pair becomes a field in this route.
                            Dim duplicateHash As New Dictionary(Of String, Object)
                            Dim locTagFields As New List(Of Object)

                            rowIndex = 0

                            ' Header names are matched exactly against the cases below.
                            ' Unrecognised columns still move rowIndex forward, so the stored
                            ' indexes line up with positions in each parsed data row.
                            For Each colName In CSVFieldNames
                                Select Case colName
                                    Case "Destination Tag"
                                        DestTagIndex = rowIndex
                                        NumberOfChecks += 1
                                    Case "Use Source Tag"
                                        UseSourceTagIndex = rowIndex
                                        NumberOfChecks += 1
                                    Case "Source Tag"
                                        SourceTagIndex = rowIndex
                                        NumberOfChecks += 1
                                    Case "Source Data Type", "Source Value Data Type"
                                        SourceDataTypeIndex = rowIndex
                                        NumberOfChecks += 1
                                    Case "Source Value"
                                        SourceValueTypeIndex = rowIndex
                                        NumberOfChecks += 1
                                    Case "Delay Time"
                                        DelayTimeIndex = rowIndex
                                        NumberOfChecks += 1
                                End Select
                                rowIndex += 1
                            Next

                            ' Without a Destination Tag column, no row is read and the route's
                            ' fields are left as they were.
                            If DestTagIndex > -1 Then
                                Dim RowMaxIndex As Integer = columnNames.GetLength(0) - 1

                                ' Starting at 1 skips the header row.
                                For r = 1 To RowMaxIndex

                                    rowValue = columnNames(r)
                                    myFields.Clear()
                                    rowLen = rowValue.Length
                                    If rowLen = 0 Then Continue For
                                    ' locError is used here as the buffer that builds the text of
                                    ' the current field.
                                    locError = ""

                                    Dim DoubleDoubleQuotes As Boolean = False

                                    Try
                                        For z = 0 To rowLen - 1

                                            ' A field boundary is a delimiter, or a quote as the
                                            ' first character, which opens a quoted first field.
                                            If rowValue(z) = CSVFieldDelimiter Or (z = 0 And rowValue(z) = Chr(34)) Then
                                                ' Emits the field collected so far. A quote at
                                                ' position 0 emits nothing because no field has
                                                ' started yet.
                                                If (z > 0 Or rowValue(z) = CSVFieldDelimiter) And DoubleDoubleQuotes = False Then myFields.Add(locError.Trim)
                                                DoubleDoubleQuotes = False
                                                locError = ""

                                                ' A quoted field is only scanned when at least two
                                                ' characters remain after z.
                                                If z + 2 < rowLen Then
                                                    ' VB's And binds tighter than Or, so this reads as
                                                    ' (delimiter And next is a quote) Or a quote at z. z
                                                    ' then moves past the opening quote, and past the
                                                    ' delimiter too when there is one.
                                                    If rowValue(z) = CSVFieldDelimiter And rowValue(z + 1) = Chr(34) Or rowValue(z) = Chr(34) Then
                                                        If rowValue(z) = Chr(34) Then
                                                            z += 1
                                                        Else
                                                            z += 2
                                                        End If

                                                        ' The count starts at 1 for the opening quote. A
                                                        ' quote followed by the delimiter closes the field
                                                        ' only when the count is even, so delimiters inside
                                                        ' quotes stay part of the value.
                                                        Dim numDoubleQuotes As Integer = 1
                                                        Dim skipFlag As Boolean = False

                                                        ' Example with ',' as delimiter and row "a,b",x: the
                                                        ' opening quote moves z to 1. The scan collects a,
                                                        ' the comma and b, then stops at the quote at 4. The
                                                        ' comma at 5 emits "a,b", and x is emitted after the
                                                        ' loop.
                                                        For y = z To rowLen - 1
                                                            If rowValue(y) = Chr(34) Then
                                                                numDoubleQuotes += 1

                                                                ' A quote as the last character of the row closes
                                                                ' the field at once. z is moved to the end so the
                                                                ' outer loop finishes.
                                                                If y = rowLen - 1 Then
                                                                    myFields.Add(locError.Trim)
                                                                    locError = ""
                                                                    z = y
                                                                    Exit For
                                                                ElseIf rowValue(y + 1) = CSVFieldDelimiter And numDoubleQuotes Mod 2 = 0 Then
                                                                    z = y
                                                                    Exit For
                                                                End If
                                                            End If

                                                            ' Inside a quoted field, a doubled quote keeps the
                                                            ' first quote and skips the second. Reading past the
                                                            ' end of the row throws, and the catch sets skipFlag
                                                            ' instead.
                                                            If skipFlag Then
                                                                skipFlag = False
                                                            Else
                                                                locError &= rowValue(y)
                                                                Try
                                                                    If rowValue(y) = Chr(34) And rowValue(y + 1) = Chr(34) Then skipFlag = True
                                                                Catch ex As Exception
                                                                    skipFlag = True
                                                                End Try
                                                            End If
                                                        Next

                                                        ' The loop variable is the method-level y, so it
                                                        ' still holds the index where the scan stopped.
                                                        If y = rowLen - 1 Then z = y
                                                    End If

                                                ElseIf z = rowLen - 1 AndAlso locError.Length = 0 AndAlso myFields.Count = NumberOfChecks - 1 AndAlso rowValue(z) = CSVFieldDelimiter Then
                                                    myFields.Add(locError.Trim)
                                                    locError = ""
                                                End If

                                            ElseIf z > 0 And z < rowLen - 1 Then
                                                ' Quotes next to a delimiter are dropped as field
                                                ' wrappers. Any other middle character, including a
                                                ' quote inside the text, is kept.
                                                If Not ((rowValue(z - 1) = CSVFieldDelimiter Or rowValue(z + 1) = CSVFieldDelimiter) And rowValue(z) = Chr(34)) Then
                                                    locError &= rowValue(z)
                                                End If
                                            Else
                                                ' The first and last characters of the row lose a
                                                ' quote but keep anything else.
                                                If Not rowValue(z) = Chr(34) Then
                                                    locError &= rowValue(z)
                                                End If
                                            End If
                                        Next
                                        ' The field left in the buffer when the scan ends has no
                                        ' delimiter after it, so it is added here.
                                        If locError.Length > 0 Then 'For one element and last element
                                            myFields.Add(locError.Trim)
                                            locError = ""
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    ' CSVFieldNames()As String from header row

                                    ' myFields should have all of the values for this dataline in the csv file
                                    sDestinationTag = myFields(DestTagIndex)
                                    If UseSourceTagIndex > -1 Then
                                        ' The text is converted to Boolean with VB's rules. Text
                                        ' that cannot convert, like a row shorter than
                                        ' DestTagIndex, throws. The per-route catch then ends
                                        ' processing of this route, so none of its collected
                                        ' fields are assigned.
                                        bUseSourceTag = myFields(UseSourceTagIndex)
                                    Else
                                        bUseSourceTag = False
                                    End If

                                    If SourceTagIndex > -1 Then
                                        sSourceTag = myFields(SourceTagIndex)
                                    End If

                                    If SourceDataTypeIndex > -1 Then
                                        ' Type names are upper-cased, and both spaced and unspaced
                                        ' forms are accepted. Any unknown name falls back to
                                        ' Double_x_Float, as does a missing column.
                                        Select Case CStr(myFields(SourceDataTypeIndex)).ToUpper
                                            Case "DOUBLE"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Double_x_Float
                                            Case "SINGLE"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Single_x_Float
                                            Case "SBYTE"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.SByte
                                            Case "BYTE"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Byte
                                            Case "SHORTINTEGER", "SHORT INTEGER"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Short_x_Integer
                                            Case "UNSIGNEDSHORTINTEGER", "UNSIGNED SHORT INTEGER"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer
                                            Case "INTEGER"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Integer
                                            Case "UNSIGNEDINTEGER", "UNSIGNED INTEGER"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Unsigned_x_Integer
                                            Case "LONGINTEGER", "LONG INTEGER"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Long_x_Integer
                                            Case "UNSIGNEDLONGINTEGER", "UNSIGNED LONG INTEGER"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer
                                            Case "BOOLEAN"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Boolean
                                            Case "STRING"
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.String
                                            Case Else
                                                typSourceValueDataType = ClassOASProperties.RouteDataTypes.Double_x_Float
                                        End Select
                                    Else
                                        typSourceValueDataType = ClassOASProperties.RouteDataTypes.Double_x_Float
                                    End If

                                    If SourceValueTypeIndex > -1 Then
                                        sSourceValue = myFields(SourceValueTypeIndex)
                                    Else
                                        ' Without a Source Value column, each field gets "0".
                                        sSourceValue = "0"
                                    End If

                                    If DelayTimeIndex > -1 Then
                                        Try
                                            ' iDT is an Integer, so the Double is rounded when
                                            ' assigned. For example, "2.5" gives 2 and "3.5" gives
                                            ' 4. Text that cannot be converted gives 0.
                                            iDT = Convert.ToDouble(myFields(DelayTimeIndex))
                                        Catch ex As Exception
                                            iDT = 0
                                        End Try
                                    Else
                                        iDT = 0
                                    End If

                                    If sDestinationTag <> "" Then
                                        ' Example key: "Tank1_|_0". A second row with the same tag
                                        ' and delay builds the same key and is ignored.
                                        If Not duplicateHash.ContainsKey(sDestinationTag & "_|_" & iDT.ToString) Then
                                            duplicateHash.Add(sDestinationTag & "_|_" & iDT.ToString, sDestinationTag & "_|_" & iDT.ToString)
                                            locTagFields.Add(New ClassDataRouteField(sDestinationTag, bUseSourceTag, sSourceTag, typSourceValueDataType, sSourceValue, iDT))
                                        End If
                                    End If
                                Next

                                ' The collected fields are copied into an array and assigned
                                ' through DataRouteFields. A route with no valid rows is not
                                ' assigned anything.
                                If locTagFields.Count > 0 Then
                                    Dim size As Integer = locTagFields.Count
                                    Dim locSubTagFields(size - 1) As ClassDataRouteField
                                    If size > 0 Then
                                        locTagFields.CopyTo(locSubTagFields, 0)
                                    End If

                                    locRoute.DataRouteFields = locSubTagFields

                                End If
                            End If

                        Catch ex As Exception

                        End Try
                    End If

                Next

            End If

            ' Field-group outcomes are not reflected here, because their exceptions are caught per
            ' route.
            Return results

        Catch ex As Exception
            ' Element 0 "Error" marks the failure and element 1 carries the exception message.
            Dim myError(1) As String

            myError(0) = "Error"
            myError(1) = "Error importing data route groups Exception: " & ex.Message

            Return myError

        End Try

    End Function


    ''' <summary>
    ''' Both the AddDataRouteGroup and SetDataRouteParameter permissions are required. They are
    ''' checked in that order, so a user lacking both gets the add-group message. locError carries
    ''' the reason from the failed check into the reply.
    ''' </summary>
    Friend Shared Function SecureCSVImportDataRoutes(SecUserName As String, SecPasswordEncrypted As String, DataRouteStrings() As String, CallDirectly As Boolean) As String()

        Dim myResults(1) As String

        Try
            Dim locError As String = ""

            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataRouteGroup", locError, False) Then
                myResults(0) = "Error"
                myResults(1) = "Invalid Security Access for Adding Data Route Groups" & vbCrLf & vbCrLf & locError
                Return myResults
            End If

            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataRouteParameter", locError, False) Then
                myResults(0) = "Error"
                myResults(1) = "Invalid Security Access for Setting Data Route Parameters" & vbCrLf & vbCrLf & locError
                Return myResults
            End If

            ' CallDirectly chooses between running the import now and handing it to the queue.
            Return localCSVImportDataRoutes(DataRouteStrings, CallDirectly)

        Catch ex As Exception
            ' The exception is logged only when error logging is switched on; the caller gets a
            ' generic message without the exception text.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureCSVImportDataRoutes: Main Exception: " & ex.Message)

            myResults(0) = "Error"
            myResults(1) = "Error Adding Data Route Groups"
            Return myResults
        End Try

    End Function
    ''' <summary>
    ''' Runs the import on the calling thread when CallDirectly is set or OASRuntime.m_Stopped is
    ''' true. Otherwise it queues the request and blocks until a reply with the same ID arrives.
    ''' </summary>
    Private Shared Function localCSVImportDataRoutes(DataRouteStrings() As String, CallDirectly As Boolean) As String()

        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localCSVImportDataRoutesProcess(DataRouteStrings)
        Else
            ' A fresh GUID ties this request to its reply in m_DataRouteConfigResponses.
            Dim locID As String = System.Guid.NewGuid.ToString

            ' The lock keeps this enqueue from overlapping other access to the queue that also
            ' locks it.
            SyncLock m_DataRouteConfigQueue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportDataRoutes", DataRouteStrings, locID))
            End SyncLock

            ' Polls every 50 ms with no limit on how long it waits, so the caller stays blocked
            ' until the reply is posted.
            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_DataRouteConfigResponses.ContainsKey(locID)
            Dim locNameAndObject As ClassNameAndObject = m_DataRouteConfigResponses.Item(locID)
            ' The reply is removed once read, so each ID is consumed a single time and the
            ' dictionary does not keep old replies.
            m_DataRouteConfigResponses.Remove(locID)
            ' Value is returned as the String() result of the queued import.
            Return locNameAndObject.Value
        End If

    End Function


#End Region


End Class
