' Exposes the UDP broadcast settings and the list of client endpoints, all of which are held on
' OASUDPBroadcast rather than in this object, and persists them through custom serialization. Each
' property setter and list method that actually changes something sets
' OASUDPBroadcast.UDPBroadcastPropertyChanged, and the tag-list setter also sets
' UDPTagsToSendChanged, marking that the settings differ from before. Clients are kept in
' UDPBroadcastTempListOfClients under the key "ip_port" with the port as the value, and each list
' method locks that dictionary while reading or changing it. Entries can be added singly, from
' parallel arrays or from CSV rows under a header, and read back sorted by key as combined names,
' parallel arrays or CSV lines. GetObjectData writes a version 3 layout, and the protected
' constructor reads any version from 1 up and fills in defaults for settings that older data
' lacks.
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization

''' <summary>
''' Serialization writes named values rather than fields, so the stored layout is defined jointly by
''' GetObjectData and the protected constructor, and the two must change together; VersionNumber
''' lets data saved in an older layout still load.
''' </summary>
<Serializable()> Public Class ClassUDPBroadcast : Implements ISerializable

#Region "Class Properties"

    ''' <summary>
    ''' Gets or sets the rate at which Broadcast messages are sent within this class
    ''' </summary>
    ''' <value>Double that is >= 0.1 seconds</value>
    Friend Property BroadcastRate As Double
        Get
            Return OASUDPBroadcast.UDPBroadcastBroadcastRate
        End Get

        Set(value As Double)
            'to avoid broadcast storms, don't let the broadcast rate be less than 0.1 seconds
            If value < 0.1 Then
                ' Values below the floor are clamped rather than rejected, so 0.05 becomes 0.1.
                ' The comparison below uses the clamped value, so setting 0.05 while 0.1 is
                ' already stored raises no change flag.
                value = 0.1
            End If

            ' The flag is raised only when the stored value really differs, so assigning the
            ' current value again leaves UDPBroadcastPropertyChanged untouched; every setter in
            ' this region follows this compare-then-store pattern.
            Dim PropChange As Boolean = False
            If OASUDPBroadcast.UDPBroadcastBroadcastRate <> value Then
                PropChange = True
            End If
            OASUDPBroadcast.UDPBroadcastBroadcastRate = value
            If PropChange = True Then
                OASUDPBroadcast.UDPBroadcastPropertyChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors OASUDPBroadcast.BindToNetworkAdapter; the deserializing constructor restores it,
    ''' together with NetworkAdapterIPAddress, only when the saved VersionNumber is 3 or higher.
    ''' </summary>
    Friend Property BindToNetworkAdapter As Boolean
        Get
            Return OASUDPBroadcast.BindToNetworkAdapter
        End Get

        Set(value As Boolean)
            Dim PropChange As Boolean = False
            If OASUDPBroadcast.BindToNetworkAdapter <> value Then
                PropChange = True
            End If
            OASUDPBroadcast.BindToNetworkAdapter = value
            If PropChange = True Then
                OASUDPBroadcast.UDPBroadcastPropertyChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the IP Address that this UDP Manager is bound to.
    ''' </summary>
    ''' <value>IP Address with no excess characters or spaces. As a string</value>
    Friend Property NetworkAdapterIPAddress As String
        Get
            Return OASUDPBroadcast.NetworkAdapterIPAddress
        End Get

        Set(value As String)
            Dim PropChange As Boolean = False
            ' The address is stored without any format check. VB string comparison treats Nothing
            ' and "" as equal, so switching between those two stores the new value but raises no
            ' flag.
            If OASUDPBroadcast.NetworkAdapterIPAddress <> value Then
                PropChange = True
            End If
            OASUDPBroadcast.NetworkAdapterIPAddress = value
            If PropChange = True Then
                OASUDPBroadcast.UDPBroadcastPropertyChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether values are broadcast to the Clients
    ''' </summary>
    ''' <value>True to enable broadcasting</value>
    Friend Property EnableBroadcast As Boolean
        Get
            Return OASUDPBroadcast.UDPBroadcastEnableBroadcast
        End Get

        Set(value As Boolean)
            ' Any exception is logged only when m_LogErrors is True and is never rethrown, so the
            ' caller sees no failure.
            Try
                Dim PropChange As Boolean = False
                If value <> OASUDPBroadcast.UDPBroadcastEnableBroadcast Then
                    PropChange = True
                End If
                OASUDPBroadcast.UDPBroadcastEnableBroadcast = value
                If PropChange = True Then
                    OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                End If
            Catch ex As Exception
                If m_LogErrors = True Then
                    LogError("ClassUDPBroadcast: EnableBroadcast: Main Exception: " & ex.Message)
                End If
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Saved as "UDPSendAllTags"; data saved before version 2 has no such entry, and the
    ''' deserializing constructor then sets it to True.
    ''' </summary>
    Friend Property SendAllTags As Boolean
        Get
            Return OASUDPBroadcast.UDPSendAllTags
        End Get

        Set(value As Boolean)
            Try
                Dim PropChange As Boolean = False
                If value <> OASUDPBroadcast.UDPSendAllTags Then
                    PropChange = True
                End If
                OASUDPBroadcast.UDPSendAllTags = value
                If PropChange = True Then
                    OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                End If
            Catch ex As Exception
                If m_LogErrors = True Then
                    LogError("ClassUDPBroadcast: EnableBroadcast: Main Exception: " & ex.Message)
                End If
            End Try
        End Set
    End Property


    ''' <summary>
    ''' The getter returns the stored array itself, so a caller who edits its elements changes
    ''' OASUDPBroadcast.UDPTagsToSend without raising any flag.
    ''' </summary>
    Friend Property TagsToSend As String()
        Get
            Return OASUDPBroadcast.UDPTagsToSend
        End Get

        Set(value As String())
            Try
                Dim PropChange As Boolean = False
                ' Builds the set of distinct, non-blank names from the incoming array, so order,
                ' blanks and repeats are ignored when deciding whether anything changed.
                Dim TagsDict As New Dictionary(Of String, Object)
                Dim UDPTag As String
                If value IsNot Nothing AndAlso value.Length > 0 Then
                    For Each UDPTag In value
                        If UDPTag <> "" Then
                            If TagsDict.ContainsKey(UDPTag) = False Then
                                TagsDict.Add(UDPTag, UDPTag)
                            End If
                        End If
                    Next
                    ' The sets count as equal only if their sizes match and each side holds every
                    ' name of the other. Example: stored {"A","B"} with incoming {"B","A","",""}
                    ' gives a two-name set with nothing missing, so nothing changes; incoming
                    ' {"A","C"} fails on "B" and replaces the list.
                    If TagsDict.Count <> OASUDPBroadcast.UDPTagsToSend.Length Then
                        PropChange = True
                    Else
                        For Each UDPTag In OASUDPBroadcast.UDPTagsToSend
                            If TagsDict.ContainsKey(UDPTag) = False Then
                                PropChange = True
                                Exit For
                            End If
                        Next
                        For Each UDPTag In TagsDict.Keys
                            If Array.IndexOf(OASUDPBroadcast.UDPTagsToSend, UDPTag) < 0 Then
                                PropChange = True
                                Exit For
                            End If
                        Next
                    End If
                    If PropChange = True Then
                        ' On a change the incoming array is copied element by element, blanks and
                        ' repeats included, into a newly sized array, so later edits to the
                        ' caller's array do not reach the stored one.
                        ReDim OASUDPBroadcast.UDPTagsToSend(value.Length - 1)
                        value.CopyTo(OASUDPBroadcast.UDPTagsToSend, 0)
                    End If
                Else
                    ' Nothing or an empty array stores a zero-length array rather than Nothing,
                    ' which keeps .Length and GetLength(0) usable here and in GetObjectData. The
                    ' flags rise only if tags were stored before.
                    If OASUDPBroadcast.UDPTagsToSend.Length <> 0 Then
                        PropChange = True
                    End If
                    ReDim OASUDPBroadcast.UDPTagsToSend(-1)
                End If

                If PropChange = True Then
                    ' A tag-list change raises UDPTagsToSendChanged as well as the general flag,
                    ' so it can be told apart from other setting changes.
                    OASUDPBroadcast.UDPTagsToSendChanged = True
                    OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                End If
            Catch ex As Exception
                If m_LogErrors = True Then
                    LogError("ClassUDPBroadcast: EnableBroadcast: Main Exception: " & ex.Message)
                End If
            End Try
        End Set
    End Property

#End Region

#Region "Class Client List Methods"
    ''' <summary>
    ''' Adds a single client to the list of IP Addresses and port numbers.
    ''' </summary>
    ''' <param name="localIPAddress">Client ipaddress in string format</param>
    ''' <param name="localPortNumber">Client port numberclient in integer form</param>
    ''' <returns>String array. First entry is "Success" or "Error". If error, second entry in array is the error message</returns>
    ''' <remarks>How to call: Call AddIPAddress(IPAddressString, PortNumber)</remarks>
    Public Function AddIPAddress(localIPAddress As String, localPortNumber As Integer) As String()
        Try
            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                If OASUDPBroadcast.UDPBroadcastTempListOfClients.ContainsKey(localIPAddress & "_" & localPortNumber.ToString) Then
                    If m_LogErrors = True Then
                        LogError("ClassUDPBroadcast: AddIPAddress: IP Address and port number already exist" & localIPAddress & "_" & localPortNumber.ToString)
                    End If
                    ' A duplicate leaves both the list and the change flag unchanged and returns
                    ' an error pair instead of throwing.
                    Return {"Error", "IP Address and port number already exist" & localIPAddress & "_" & localPortNumber.ToString}
                Else
                    OASUDPBroadcast.UDPBroadcastTempListOfClients.Add(localIPAddress & "_" & localPortNumber.ToString, localPortNumber)
                    OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                End If
            End SyncLock
            Return {"Success"}
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: AddIPAddress: Main Exception: " & ex.Message)
            End If
            Return {"Error", "Error adding IP Address " & localIPAddress}
        End Try
    End Function

    ''' <summary>
    ''' This method adds multiple clients to the list of IP Addresses and port numbers.
    ''' </summary>
    ''' <param name="localIPAddresses">Array of client ipaddresses.  In string format.</param>
    ''' <param name="localPortNumbers">Array of client port numbers. In integer format.</param>
    ''' <returns>String array. First entry is "Success" or "Error". If error, second entry in array is the error message</returns>
    ''' <remarks>The input to this call are two arrays.  localIPAddress array's entry must correspond with the localPortNumbers array entry
    ''' How to call: 
    '''      CallAddIPAddresses(IPAddressStringArray, PortNumberIntArray)</remarks>
    Public Function AddIPAddresses(localIPAddresses As String(), localPortNumbers As Integer()) As String()
        ' The arrays are paired by index over the length of localIPAddresses. A shorter port array
        ' throws partway through, entries already added stay, and the catch returns the generic
        ' error. Duplicates are skipped without being reported, so the result is "Success" even
        ' when nothing was added.
        Try
            Dim IPAddress As String
            Dim PortNumber As Integer
            Dim ErrorString As String = ""
            Dim ii As Integer
            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients

                For ii = 0 To localIPAddresses.GetLength(0) - 1
                    IPAddress = localIPAddresses(ii)
                    PortNumber = localPortNumbers(ii)
                    If OASUDPBroadcast.UDPBroadcastTempListOfClients.ContainsKey(IPAddress & "_" & PortNumber.ToString) = False Then
                        OASUDPBroadcast.UDPBroadcastTempListOfClients.Add(IPAddress & "_" & PortNumber.ToString, PortNumber)
                        OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                    End If
                Next
            End SyncLock
            If ErrorString = "" Then
                Return {"Success"}
            End If
            Return {"Error", ErrorString}
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: AddIPAddresses: Main Exception: " & ex.Message)
            End If
            Return {"Error", "Error adding IP Addresses"}
        End Try
    End Function

    ''' <summary>
    ''' Treats the first row as a header that must contain columns labelled exactly "IP Address" and
    ''' "Port Number", in any position. Each later row must yield exactly as many fields as the
    ''' header, and its port must convert to Int32. Returns two entries: "Success" or "Error",
    ''' followed by a message with the number added and, on error, the data rows that failed.
    ''' </summary>
    Friend Function CSVImportIPAddresses(ByVal CSVImportStrings As String()) As String()
        Dim ReturnStringArray(1) As String
        Dim NumberOfFields As Integer
        Dim IntPort As Integer
        Dim GoodPort As Boolean
        Try

            Dim ErrorString As String = "? IP Addresses Imported Successfully"
            Dim RowsWithErrors As String = ""
            Dim HeaderString As String = ""

            Dim CurrentRowString As String
            Dim CurrentStringSegments() As String
            Dim RowIndex As Integer = 0
            Dim LabelIndex As Integer
            Dim CurrentRow As Integer = 0
            Dim IndexIPAddress As Integer = -1
            Dim IPAddressAndPortIndex As Integer = -1
            'first thing to do is extract the header row
            If CSVImportStrings IsNot Nothing AndAlso CSVImportStrings.GetLength(0) - 1 > 0 Then
                ' At least two rows are needed, a header plus one data row; Nothing, an empty
                ' array or a header alone skip all work and report "Success" with 0 added. The
                ' whole import holds the client-list lock, so the list cannot change between a
                ' duplicate check and its insert.
                SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                    Dim StringIPAddress As String
                    Dim Column As Integer
                    Dim ColumnSub As Integer
                    Dim RowLength As Integer
                    Dim CurrentColumnString As String
                    Dim IsQuoteQuote As Boolean
                    Dim NumberDoubleQuotes As Integer
                    Dim CSVDelimiter As String = ","
                    For Each CurrentRowString In CSVImportStrings
                        If HeaderString = "" Then
                            HeaderString = CurrentRowString
                            ' The delimiter is taken to be the character right after the "IP
                            ' Address" label, so "IP Address;Port Number" yields ";". If that
                            ' label is absent or ends the header, the default "," stays.
                            Dim IPAddressPosition As Integer = HeaderString.IndexOf("IP Address")
                            If IPAddressPosition >= 0 AndAlso HeaderString.Length > IPAddressPosition + 10 Then
                                CSVDelimiter = HeaderString.Substring(IPAddressPosition + 10, 1)
                            End If
                            ' Labels are compared exactly, so surrounding spaces, quotes or a
                            ' different case leave a column unfound, and a repeated label keeps
                            ' its last position. NumberOfFields sets how many fields every data
                            ' row must produce.
                            Dim ColumnLabels() As String = CurrentRowString.Split(CSVDelimiter)
                            NumberOfFields = ColumnLabels.GetLength(0)
                            LabelIndex = -1
                            For Each CSVFieldName As String In ColumnLabels
                                LabelIndex = LabelIndex + 1
                                If CSVFieldName = "IP Address" Then
                                    IndexIPAddress = LabelIndex
                                End If
                                If CSVFieldName = "Port Number" Then
                                    IPAddressAndPortIndex = LabelIndex
                                End If
                            Next
                            ' A missing column returns at once, before any data row is read or the
                            ' list is touched.
                            If IndexIPAddress < 0 Or IPAddressAndPortIndex < 0 Then
                                'need both to proceed
                                ReturnStringArray(0) = "Error"
                                ReturnStringArray(1) = "No IP Addresses were imported.  IP Address and Port Number columns are required"
                                Return ReturnStringArray
                            End If
                            Continue For
                        End If

                        ' Each data row is split by the character scanner below instead of Split,
                        ' so a field that follows a delimiter may be wrapped in double quotes,
                        ' contain the delimiter, and use a doubled quote for a literal quote.
                        CurrentStringSegments = {}

                        RowLength = CurrentRowString.Length
                        CurrentColumnString = ""
                        If RowLength > 0 Then
                            For Column = 0 To RowLength - 1
                                ' At a delimiter the text gathered so far becomes a field. If the
                                ' next character is a quote and at least one more character
                                ' follows, the inner loop reads a quoted field starting just after
                                ' that quote, counting quotes so that a quote before a delimiter
                                ' closes the field only when the count is even.
                                If CStr(CurrentRowString(Column)) = CSVDelimiter Then
                                    ReDim Preserve CurrentStringSegments(CurrentStringSegments.GetLength(0))
                                    CurrentStringSegments(CurrentStringSegments.GetLength(0) - 1) = CurrentColumnString
                                    CurrentColumnString = ""
                                    If Column + 2 < RowLength AndAlso CurrentRowString(Column + 1) = """"c Then
                                        Column = Column + 2
                                        NumberDoubleQuotes = 1
                                        IsQuoteQuote = False
                                        ' Example with ",": for a,"b""c",d the scan starts at b
                                        ' and appends it, appends the first quote of the doubled
                                        ' pair and skips the second, then appends c. At the quote
                                        ' before the comma the count is 4, which is even, so the
                                        ' field b"c is stored and the outer loop resumes at d.
                                        For ColumnSub = Column To RowLength - 1
                                            If CurrentRowString(ColumnSub) = """"c Then
                                                NumberDoubleQuotes += 1
                                                ' A quote in the last column ends the field at the
                                                ' end of the row, and that closing quote is not
                                                ' appended.
                                                If ColumnSub = RowLength - 1 Then
                                                    ReDim Preserve CurrentStringSegments(CurrentStringSegments.GetLength(0))
                                                    CurrentStringSegments(CurrentStringSegments.GetLength(0) - 1) = CurrentColumnString
                                                    CurrentColumnString = ""
                                                    Column = ColumnSub
                                                    Exit For
                                                End If
                                                If CStr(CurrentRowString(ColumnSub + 1)) = CSVDelimiter And NumberDoubleQuotes Mod 2 = 0 Then
                                                    ReDim Preserve CurrentStringSegments(CurrentStringSegments.GetLength(0))
                                                    CurrentStringSegments(CurrentStringSegments.GetLength(0) - 1) = CurrentColumnString
                                                    CurrentColumnString = ""
                                                    ' Column is left on the delimiter, and the outer For
                                                    ' then steps past it, so that delimiter does not
                                                    ' push a second, empty field.
                                                    Column = ColumnSub + 1
                                                    Exit For
                                                End If
                                            End If

                                            ' IsQuoteQuote makes the second quote of a doubled
                                            ' pair be skipped, so "" inside a quoted field yields
                                            ' a single quote.
                                            If IsQuoteQuote = True Then
                                                IsQuoteQuote = False
                                            Else
                                                CurrentColumnString = CurrentColumnString & CurrentRowString(ColumnSub)

                                                ' ColumnSub + 1 is only read when the current
                                                ' character is a quote, and a quote in the last
                                                ' column has already exited above, so the index
                                                ' stays inside the row.
                                                If CurrentRowString(ColumnSub) = """"c AndAlso CurrentRowString(ColumnSub + 1) = """"c Then
                                                    IsQuoteQuote = True
                                                End If
                                            End If
                                        Next
                                        If ColumnSub = RowLength - 1 Then
                                            Column = ColumnSub
                                        End If
                                    End If
                                ElseIf Column > 0 And Column < RowLength - 1 Then
                                    ' Outside the quoted scan, a quote next to a delimiter is
                                    ' dropped and other characters are kept, and the branch below
                                    ' drops a quote in the first or last column. A simple quoted
                                    ' first field therefore loses its quotes, but a delimiter
                                    ' inside it still splits it.
                                    If Not ((CStr(CurrentRowString(Column - 1)) = CSVDelimiter Or CStr(CurrentRowString(Column + 1)) = CSVDelimiter) And CurrentRowString(Column) = """"c) Then
                                        CurrentColumnString = CurrentColumnString & CurrentRowString(Column)
                                    End If
                                ElseIf CurrentRowString(Column) <> """"c Then
                                    CurrentColumnString = CurrentColumnString & CurrentRowString(Column)
                                End If
                            Next
                            ' A row ending in a delimiter adds a final empty field, so "a," yields
                            ' two fields. An empty row yields none, so it is reported as an error,
                            ' since the header always gives at least one field.
                            If CurrentColumnString.Length > 0 OrElse CStr(CurrentRowString(RowLength - 1)) = CSVDelimiter Then
                                ReDim Preserve CurrentStringSegments(CurrentStringSegments.GetLength(0))
                                CurrentStringSegments(CurrentStringSegments.GetLength(0) - 1) = CurrentColumnString
                                CurrentColumnString = ""
                            End If

                        End If
                        Dim SegmentCount As Integer = CurrentStringSegments.GetLength(0)
                        ' CurrentRow numbers data rows from 1, not counting the header, and these
                        ' numbers are what the error message lists.
                        CurrentRow = CurrentRow + 1
                        If SegmentCount <> NumberOfFields Then
                            'the number of columns with data is not the same as the number of fields. 
                            If RowsWithErrors = "" Then
                                RowsWithErrors = RowsWithErrors & CurrentRow.ToString
                            Else
                                RowsWithErrors = RowsWithErrors & ", " & CurrentRow.ToString
                            End If
                        Else
                            StringIPAddress = CurrentStringSegments(IndexIPAddress)

                            GoodPort = False
                            Try
                                ' Convert.ToInt32 throws on blank or non-numeric text, which marks
                                ' the row as an error; any Int32 is accepted, including negative
                                ' values and values above 65535.
                                IntPort = Convert.ToInt32(CurrentStringSegments(IPAddressAndPortIndex))
                                GoodPort = True
                            Catch ex As Exception
                                If RowsWithErrors = "" Then
                                    RowsWithErrors = RowsWithErrors & CurrentRow.ToString
                                Else
                                    RowsWithErrors = RowsWithErrors & ", " & CurrentRow.ToString
                                End If
                            End Try
                            ' An address and port already listed are skipped without being counted
                            ' or reported. Example: three data rows where row 2 has port "abc" and
                            ' row 3 repeats row 1 return "Error" with "Errors in Rows:2" and "1 IP
                            ' Addresses and Client Ports Added".
                            If GoodPort = True AndAlso OASUDPBroadcast.UDPBroadcastTempListOfClients.ContainsKey(StringIPAddress & "_" & IntPort.ToString) = False Then
                                OASUDPBroadcast.UDPBroadcastTempListOfClients.Add(StringIPAddress & "_" & IntPort.ToString, IntPort)
                                OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                                RowIndex = RowIndex + 1
                            End If
                        End If

                    Next
                End SyncLock

            End If
            ErrorString = RowIndex.ToString & " IP Addresses and Client Ports Added"
            If RowsWithErrors = "" Then
                ReturnStringArray(0) = "Success"
                ReturnStringArray(1) = ErrorString
                Return ReturnStringArray
            End If
            ReturnStringArray(0) = "Error"
            ReturnStringArray(1) = "Errors in Rows:" & RowsWithErrors & vbCrLf & ErrorString
            Return ReturnStringArray
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: CSVImportIPAddresses: Main Exception: " & ex.Message)
            End If
            ReturnStringArray(0) = "Error"
            ReturnStringArray(1) = "Error in CSV Import"
            Return ReturnStringArray
        End Try

    End Function
    Friend Function CSVExportIPAddresses() As String()
        Try
            Dim SortedClients As New List(Of Object)

            Dim ClientName As String
            Dim LocalString As List(Of String)
            LocalString = New List(Of String)

            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                For Each ClientName In OASUDPBroadcast.UDPBroadcastTempListOfClients.Keys
                    SortedClients.Add(ClientName)
                Next

                SortedClients.Sort()

                For Each ClientName In SortedClients
                    Dim PortNumber As Integer = CInt(OASUDPBroadcast.UDPBroadcastTempListOfClients(ClientName))
                    Dim Index As Integer = ClientName.LastIndexOf("_")
                    Dim IPAddress As String = ClientName.Remove(Index)
                    LocalString.Add(IPAddress & CSVDelimiter & PortNumber.ToString)
                Next
            End SyncLock

            Return LocalString.ToArray
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: CSVExportIPAddresses: Main Exception: " & ex.Message)
            End If
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' The method removes a single ip address and port from the list of IP Addresses and Port Numbers
    ''' </summary>
    ''' <param name="localIPAddress">Client ipaddress in string format</param>
    ''' <param name="localPortNumber">Client port number in integer format</param>
    ''' <returns>String array. First entry is "Success" or "Error". If error, second entry in array is the error message</returns>
    ''' <remarks>How to call: Call RemoveIPAddress(IPAddressString, PortNumber)</remarks>
    Public Function RemoveIPAddress(localIPAddress As String, localPortNumber As Integer) As String()
        Try
            ' VB compares Nothing as equal to "", so a Nothing address is rejected here too,
            ' before the lock is taken.
            If localIPAddress = "" Then
                If m_LogErrors = True Then
                    LogError("ClassUDPBroadcast: AddIPAddress: IP Address is blank")
                End If
                Return {"Error", "IP Address is blank"}
            End If
            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                ' Removal needs the exact key that was added, so the address text must match
                ' character for character; asking to remove a missing entry leaves the change flag
                ' unset.
                If OASUDPBroadcast.UDPBroadcastTempListOfClients.ContainsKey(localIPAddress & "_" & localPortNumber.ToString) Then
                    OASUDPBroadcast.UDPBroadcastTempListOfClients.Remove(localIPAddress & "_" & localPortNumber.ToString)
                    OASUDPBroadcast.UDPBroadcastPropertyChanged = True
                    Return {"Success"}
                Else
                    If m_LogErrors = True Then
                        LogError("ClassUDPBroadcast: AddIPAddress: IP Address and port number do not exist " & localIPAddress & "_" & localPortNumber.ToString)
                    End If
                    Return {"Error", "IP Address and port number do not exist " & localIPAddress & "_" & localPortNumber.ToString}
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: RemoveIPAddress: Main Exception: " & ex.Message)
            End If
            Return {"Error", "Error removing IP Address " & localIPAddress}
        End Try
    End Function

    ''' <summary>
    ''' Removes all ipaddresses and port numbers from the list of IP addresses and port numbers
    ''' </summary>
    ''' <remarks>How to call: Call RemoveAllIPAddresses()</remarks>
    Public Sub RemoveAllIPAddresses()

        ' Clearing always raises the change flag, even if the list was already empty, and with no
        ' Try here any exception reaches the caller.
        SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
            OASUDPBroadcast.UDPBroadcastTempListOfClients.Clear()
            OASUDPBroadcast.UDPBroadcastPropertyChanged = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the client IP and Port as a combined string in an array
    ''' </summary>
    ''' <returns>String array of ipaddress_portname
    ''' for example, if the ip address is 192.0.0.1 and the port number is 1234
    ''' then the string will look like this:
    ''' 192.0.0.1_1234
    ''' </returns>
    ''' <remarks>How to call: dim clients() as string
    ''' clients = GetIPAddressesAndPortNames()</remarks>
    Public Function GetIPAddressesAndPortNames() As String()
        Try
            Dim SortedClients As New List(Of String)

            Dim ClientName As String
            ' Keys are copied while locked and sorted after the lock is released, so the sort does
            ' not block other list methods, and the returned array is a separate copy the caller
            ' may change.
            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                For Each ClientName In OASUDPBroadcast.UDPBroadcastTempListOfClients.Keys
                    SortedClients.Add(ClientName)
                Next
            End SyncLock
            If SortedClients.Count > 0 Then
                SortedClients.Sort()
            End If
            Return SortedClients.ToArray
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: GetIPAddressesAndPortNames: Main Exception: " & ex.Message)
            End If
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Get the ip addresses and ports as two separate arrays.  Each array has a corresponding entry.
    ''' </summary>
    ''' <returns>Returns object array containing two elements.
    ''' Element 0 is the ip address array of strings
    ''' Element 1 is an array of integers (these are the port numbers)
    ''' </returns>
    ''' <remarks><code>
    ''' Example:  Dim RetVal() as object
    '''           RetVal = GetIPAddressesAndPorts()
    '''           Dim IPAddress() as String = Cstr(RetVal(0))
    '''           Dim Ports() as Integer = CInt(RetVal(1))
    ''' </code></remarks>
    Public Function GetIPAddressesAndPorts() As Object()
        Try
            Dim SortedClients As New List(Of String)
            Dim ClientName As String
            Dim IPAddresses As New List(Of String)
            Dim Ports As New List(Of Integer)
            Dim ClientNameDup As String

            ' Both lists are filled from the same sorted key order, so element i of the address
            ' array belongs with element i of the port array.
            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                For Each ClientName In OASUDPBroadcast.UDPBroadcastTempListOfClients.Keys
                    SortedClients.Add(ClientName)
                Next
                If SortedClients.Count > 0 Then
                    SortedClients.Sort()
                End If
                For Each ClientNameDup In SortedClients
                    Dim PortNumber As Integer = CInt(OASUDPBroadcast.UDPBroadcastTempListOfClients(ClientNameDup))
                    Dim Index As Integer = ClientNameDup.LastIndexOf("_")
                    Dim IPAddress As String = ClientNameDup.Remove(Index)
                    IPAddresses.Add(IPAddress)
                    Ports.Add(PortNumber)
                Next

            End SyncLock
            ' Element 0 is a String() and element 1 an Integer(). The catch below returns empty
            ' arrays of the same types, so a caller can cast both elements without checking for
            ' Nothing.
            Return {IPAddresses.ToArray, Ports.ToArray}
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: GetIPAddressesAndPorts: Main Exception: " & ex.Message)
            End If
            Dim ReturnValues(1) As Object
            Dim IPAddresses() As String = {}
            Dim Ports() As Integer = {}
            ReturnValues(0) = IPAddresses
            ReturnValues(1) = Ports
            Return ReturnValues
        End Try
    End Function

#End Region

#Region "Save and Copy methods"

    ''' <summary>
    ''' Always writes VersionNumber 3, and the protected constructor uses that number to decide
    ''' which of the following keys to read, so keys must not be renamed or dropped without changing
    ''' both.
    ''' </summary>
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        Dim VersionNumber As Integer
        Dim NumberOfClients As Integer
        Dim Index As Integer
        Dim TagsToSendCount As Integer
        Dim TagIndex As Integer

        Try
            VersionNumber = 3
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("EnableBroadcast", OASUDPBroadcast.UDPBroadcastEnableBroadcast)
            info.AddValue("BroadcastRate", OASUDPBroadcast.UDPBroadcastBroadcastRate)
            info.AddValue("BindToNetworkAdapter", OASUDPBroadcast.BindToNetworkAdapter)
            info.AddValue("NetworkAdapterIPAddress", OASUDPBroadcast.NetworkAdapterIPAddress)
            info.AddValue("UDPServerRemotingPort", 50000)

            Index = 0
            SyncLock OASUDPBroadcast.UDPBroadcastTempListOfClients
                NumberOfClients = OASUDPBroadcast.UDPBroadcastTempListOfClients.Count
                info.AddValue("NumberOfClients", NumberOfClients)
                For Each de As KeyValuePair(Of String, Object) In OASUDPBroadcast.UDPBroadcastTempListOfClients
                    Dim PortNumber As Integer = CInt(de.Value)
                    Dim ClientName As String = de.Key
                    Dim LastIndex As Integer = ClientName.LastIndexOf("_")
                    Dim ClientIPAddress As String = ClientName.Remove(LastIndex)
                    info.AddValue("ClientIPAddress" & Index.ToString, ClientIPAddress)
                    info.AddValue("ClientPortNumber" & Index.ToString, PortNumber)
                    Index += 1
                Next
            End SyncLock
            info.AddValue("UDPSendAllTags", OASUDPBroadcast.UDPSendAllTags)
            ' Tags are saved as TagsToSendCount followed by TagToSend-0, TagToSend-1 and so on, in
            ' stored order.
            TagsToSendCount = OASUDPBroadcast.UDPTagsToSend.GetLength(0)
            info.AddValue("TagsToSendCount", TagsToSendCount)
            For TagIndex = 0 To TagsToSendCount - 1
                info.AddValue("TagToSend-" & TagIndex.ToString, OASUDPBroadcast.UDPTagsToSend(TagIndex))
            Next
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so the serializer receives whatever values
            ' were added before the failure.
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Needs no setup, since every property and method here works on OASUDPBroadcast instead of on
    ''' fields set in a constructor.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Loading writes into OASUDPBroadcast rather than into fields of the new object, so
    ''' deserializing replaces the current settings and client list.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)

        Try
            Dim VersionNumber As Integer
            Dim Index As Integer = 0

            VersionNumber = info.GetInt32("VersionNumber")

            ' Version 1 data provides the broadcast switch, the rate and the clients. The rate
            ' goes straight to the field, so the 0.1 floor of the BroadcastRate setter is not
            ' applied. The list is cleared and refilled through the indexer, so a repeated key
            ' overwrites rather than throws.
            If VersionNumber >= 1 Then
                OASUDPBroadcast.UDPBroadcastEnableBroadcast = info.GetBoolean("EnableBroadcast")
                OASUDPBroadcast.UDPBroadcastBroadcastRate = info.GetDouble("BroadcastRate")
                Dim NumberOfClients As Integer = info.GetInt32("NumberOfClients")
                OASUDPBroadcast.UDPBroadcastTempListOfClients.Clear()
                Dim ClientName As String
                Dim ClientPortNumber As Integer
                For Index = 0 To NumberOfClients - 1
                    ClientName = info.GetString("ClientIPAddress" & Index.ToString)
                    ClientPortNumber = info.GetInt32("ClientPortNumber" & Index.ToString)
                    OASUDPBroadcast.UDPBroadcastTempListOfClients(ClientName & "_" & ClientPortNumber.ToString) = ClientPortNumber
                Next

            End If
            If VersionNumber >= 2 Then
                Dim TagsToSendCount As Integer = info.GetInt32("TagsToSendCount")
                Dim TagNumberIndex As Integer
                ' With a count of 0, TagNames(-1) is a zero-length array, which the TagsToSend
                ' setter treats as clearing the list. Going through the setter lets it compare
                ' against the current tags and raise UDPTagsToSendChanged.
                Dim TagNames(TagsToSendCount - 1) As String
                For TagNumberIndex = 0 To TagsToSendCount - 1
                    Dim TagName As String = info.GetString("TagToSend-" & TagNumberIndex.ToString)
                    TagNames(TagNumberIndex) = TagName
                Next
                Me.TagsToSend = TagNames
                OASUDPBroadcast.UDPSendAllTags = info.GetBoolean("UDPSendAllTags")
            Else
                ' Data older than version 2 carries no tag entries, so all tags are sent and the
                ' selection list is emptied.
                OASUDPBroadcast.UDPSendAllTags = True
                Dim ReadTags() As String = {}
                Me.TagsToSend = ReadTags
            End If
            ' Only version 3 data carries the adapter settings; older data leaves the current
            ' BindToNetworkAdapter and NetworkAdapterIPAddress as they are.
            If VersionNumber >= 3 Then
                OASUDPBroadcast.BindToNetworkAdapter = info.GetBoolean("BindToNetworkAdapter")
                OASUDPBroadcast.NetworkAdapterIPAddress = info.GetString("NetworkAdapterIPAddress")
            End If

            ' Raised after every successful load, even when nothing differs, so the loaded
            ' settings are always marked as changed.
            OASUDPBroadcast.UDPBroadcastPropertyChanged = True
        Catch ex As Exception
            ' A missing or mistyped entry throws to here after earlier values have already been
            ' written, and the final flag assignment above is then skipped.
            If m_LogErrors = True Then
                LogError("ClassUDPBroadcast: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

#End Region
End Class
