' Keeps a set of local UDP port numbers, each paired with a ClassUDPListener, and polls those
' listeners from a timer; a second class rebuilds framed messages from a byte stream. Ports enter
' through AddPortNumber, AddPortNumbers, CSV import or deserialization, and each entry is written
' to two dictionaries keyed by the port's decimal string. EnableReceive starts or stops a 100 ms
' timer whose callback initializes new listeners or calls ProcessData on ready ones. Methods that
' take both dictionary locks take the listener lock first and the server lock second.
' ClassUDPReceiveMessage buffers bytes from AddBytes, and GetClientData turns complete headers and
' payloads into whole messages.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Threading

<Serializable()> Public Class ClassUDPReceive
    Implements ISerializable
    Private m_EnableReceive As Boolean = False
    ''' <summary>
    ''' Starts at 5. The setter never stores less than 2, and GetClientData raises it when a
    ''' received header asks for a longer delay.
    ''' </summary>
    Private m_WatchdogRate As Double = 5

    Friend Property WatchdogRate() As Double
        Get
            Return (m_WatchdogRate)
        End Get
        Set(ByVal Value As Double)
            ' Values below 2 are clamped, so setting 1.5 stores 2.
            If Value < 2 Then
                Value = 2
            End If
            m_WatchdogRate = Value
        End Set
    End Property
    Friend Property EnableReceive() As Boolean
        Get
            Return (m_EnableReceive)
        End Get
        Set(ByVal Value As Boolean)
            Try
                ' startStop is True only when the new value differs from the current one.
                Dim startStop As Boolean = False
                If Value <> m_EnableReceive Then
                    startStop = True
                End If

                m_EnableReceive = Value


                If m_EnableReceive = True Then
                    If startStop = True And RuntimeStarted = True Then
                    End If
                    ' ReceiveTimerIsEnabled records whether the timer is running, so setting True
                    ' twice does not restart the timer's schedule; Change(100, 100) fires the
                    ' first tick after 100 ms and then every 100 ms.
                    If ReceiveTimerIsEnabled = False Then
                        ReceiveTimerIsEnabled = True
                        ReceiveTimer.Change(100, 100)
                    End If
                Else
                    If startStop = True And RuntimeStarted = True Then
                    End If

                    If ReceiveTimerIsEnabled = True Then
                        ReceiveTimerIsEnabled = False
                        ' A due time and period of -1 equal Timeout.Infinite, which stops the
                        ' timer from firing.
                        ReceiveTimer.Change(-1, -1)
                    End If
                End If

            Catch ex As Exception
                ' Exceptions are logged only when m_LogErrors is set and are never rethrown to the
                ' caller.
                If m_LogErrors = True Then LogError("ClassUDPReceive: EnableReceive: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Maps a port's decimal string, for example "5000", to the port as a boxed Integer; every add
    ''' and remove updates this dictionary and m_ListOfUDPListeners together, so both hold the same
    ''' keys.
    ''' </summary>
    Private m_ListOfServers As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the ClassUDPListener for each port, under the same key as m_ListOfServers.
    ''' </summary>
    Private m_ListOfUDPListeners As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Returns {"Success"} or {"Error", message}; a port that is already registered is reported as
    ''' an error, and its existing listener is left in place.
    ''' </summary>
    Public Function AddPortNumber(ByVal localPortNumber As Integer) As String()
        Try
            ' Locks are taken in the same order as in the other methods that take both, so two
            ' such calls cannot each hold one lock while waiting for the other.
            SyncLock m_ListOfUDPListeners
                SyncLock m_ListOfServers

                    If m_ListOfServers.ContainsKey(localPortNumber.ToString) = True Then
                        If m_LogErrors = True Then LogError("ClassUDPReceive: AddPortNumber: Port number already exist" & localPortNumber.ToString)
                        Return New String() {"Error", "Port number already exists " & localPortNumber.ToString}
                    Else
                        m_ListOfServers.Add(localPortNumber.ToString, localPortNumber)
                        m_ListOfUDPListeners.Add(localPortNumber.ToString, New ClassUDPListener(localPortNumber))
                    End If
                End SyncLock
            End SyncLock
            Return New String() {"Success"}
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: AddPortNumber: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error adding port number " & localPortNumber.ToString}
        End Try
    End Function
    ''' <summary>
    ''' Ports that are already present are skipped without a message; the loop never writes to s, so
    ''' a run that finishes returns {"Success"}, and only an exception gives the error result.
    ''' </summary>
    Public Function AddPortNumbers(ByVal localPortNumbers() As Integer) As String()
        Try
            Dim lpn As Integer
            Dim loopCounter As Integer
            Dim s As String = ""

            SyncLock m_ListOfUDPListeners
                SyncLock m_ListOfServers
                    ' An empty array runs no iterations, and a Nothing array throws, which the
                    ' Catch turns into the error result.
                    For loopCounter = 0 To localPortNumbers.GetLength(0) - 1
                        lpn = localPortNumbers(loopCounter)
                        If m_ListOfServers.ContainsKey(lpn.ToString) = True Then

                        Else
                            m_ListOfServers.Add(lpn.ToString, lpn)
                            m_ListOfUDPListeners.Add(lpn.ToString, New ClassUDPListener(lpn))
                        End If

                    Next
                End SyncLock
            End SyncLock

            If s = "" Then
                Return New String() {"Success"}
            Else
                Return New String() {"Error", s}
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: AddPortNumbers: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error adding port numbers"}
        End Try
    End Function
    ''' <summary>
    ''' Reads CSV lines where the first line is a header containing a "Port Number" column, and
    ''' registers each valid port from the rows after it; returns a two-element array with "Success"
    ''' or "Error" and a summary text.
    ''' </summary>
    Friend Function CSVImportPortNumbers(ByVal CSVImportStrings() As String) As String()
        Dim returnStrings(1) As String
        Try
            Dim endMessage As String = "? Port Numbers Imported Successfully"
            Dim errorMessage As String = ""
            Dim headerRow As String = ""
            Dim csvLine As String
            Dim splitStrings() As String
            Dim numberAdded As Integer = 0
            Dim posCounter As Integer
            Dim colCounter As Integer
            Dim splitColumns As Integer
            Dim linePos As Integer
            Dim waitCounter As Integer
            Dim columnNumber As Integer = -1
            Dim tempString As String
            Dim convertSuccess As Boolean
            Dim convertNumber As Integer
            Dim linesImported As Integer = 0
            Dim totalItems As Integer
            Dim exceptTC As Integer
            Dim Skip As Boolean

            Dim columnSeparator As String = ","

            If Not CSVImportStrings Is Nothing Then
                ' At least two lines are needed, a header and one row; a header-only file skips
                ' the loop and returns "Success" with "0 Port Numbers Added".
                If CSVImportStrings.GetLength(0) - 1 > 0 Then

                    SyncLock m_ListOfUDPListeners
                        SyncLock m_ListOfServers

                            For Each csvLine In CSVImportStrings

                                ' The first line becomes the header; if that line is empty,
                                ' headerRow stays empty and the next line is taken as the header
                                ' instead.
                                If headerRow = "" Then
                                    headerRow = csvLine

                                    ' The separator is the character right after the 11-character
                                    ' text "Port Number". For "Name;Port Number;Desc" the index is
                                    ' 5, so the character at 16, ';', becomes the separator; when
                                    ' the column is last, the default comma stays.
                                    Dim columnNumberTest As Integer = headerRow.IndexOf("Port Number")
                                    If columnNumberTest >= 0 AndAlso headerRow.Length > columnNumberTest + 11 Then
                                        columnSeparator = headerRow.Substring(columnNumberTest + 11, 1)
                                    End If

                                    ' The header is split plainly with no quote handling, and its
                                    ' column count becomes totalItems, which every data row must
                                    ' match exactly.
                                    Dim strArray() As String = csvLine.Split(columnSeparator)
                                    totalItems = strArray.GetLength(0)

                                    colCounter = -1

                                    ' The match must be the exact cell text, and if several cells
                                    ' match, the last one sets columnNumber.
                                    For Each tempString In strArray
                                        colCounter += 1
                                        If tempString = "Port Number" Then
                                            columnNumber = colCounter
                                        End If
                                    Next

                                    If columnNumber < 0 Then
                                        returnStrings(0) = "Error"
                                        returnStrings(1) = "No Port Numbers were imported.  Port Number column is required"
                                        Return returnStrings
                                    End If

                                Else
                                    ' Data rows are split character by character so that
                                    ' double-quoted fields may contain separators and doubled
                                    ' quotes.
                                    splitStrings = New String() {}

                                    splitColumns = csvLine.Length
                                    tempString = ""

                                    If splitColumns > 0 Then
                                        For posCounter = 0 To splitColumns - 1
                                            If csvLine.Chars(posCounter) = columnSeparator Then
                                                ' Each ReDim Preserve grows the array by one slot
                                                ' and keeps its contents; the finished field goes
                                                ' into the new last slot.
                                                ReDim Preserve splitStrings(splitStrings.GetLength(0) + 1 - 1)
                                                splitStrings(splitStrings.GetLength(0) - 1) = tempString
                                                tempString = ""
                                                ' A quote just after a separator starts a quoted
                                                ' field, and posCounter += 2 moves to the first
                                                ' character inside the quotes; exceptTC counts
                                                ' quotes seen, starting at 1 for the opening one.
                                                If posCounter + 2 < splitColumns AndAlso csvLine.Chars(posCounter + 1) = Chr(34) Then
                                                    posCounter += 2
                                                    exceptTC = 1
                                                    Skip = False
                                                    For linePos = posCounter To splitColumns - 1
                                                        ' A quote ends the field when it is the last
                                                        ' character of the line, or when a separator follows
                                                        ' it and the quote count is even.
                                                        If csvLine.Chars(linePos) = Chr(34) Then
                                                            exceptTC += 1
                                                            If linePos = splitColumns - 1 Then
                                                                ReDim Preserve splitStrings(splitStrings.GetLength(0) + 1 - 1)
                                                                splitStrings(splitStrings.GetLength(0) - 1) = tempString
                                                                tempString = ""
                                                                posCounter = linePos
                                                                Exit For
                                                            Else
                                                                If csvLine.Chars(linePos + 1) = columnSeparator And exceptTC Mod 2 = 0 Then
                                                                    ReDim Preserve splitStrings(splitStrings.GetLength(0) + 1 - 1)
                                                                    splitStrings(splitStrings.GetLength(0) - 1) = tempString
                                                                    tempString = ""
                                                                    ' posCounter is left on the separator that closes
                                                                    ' the quoted field, so the outer Next steps past it
                                                                    ' without adding an extra empty field.
                                                                    posCounter = linePos + 1
                                                                    Exit For
                                                                End If
                                                            End If
                                                        End If
                                                        ' A doubled quote keeps one quote character. For
                                                        ' "a""b", the count goes 2 and then 3 at the pair,
                                                        ' the first quote is appended and the second
                                                        ' skipped, and the closing quote makes the count 4
                                                        ' before the separator, giving the field a"b.
                                                        If Skip = True Then
                                                            Skip = False
                                                        Else
                                                            tempString = tempString & csvLine.Chars(linePos)
                                                            If csvLine.Chars(linePos) = Chr(34) AndAlso linePos + 1 < splitColumns AndAlso csvLine.Chars(linePos + 1) = Chr(34) Then
                                                                Skip = True
                                                            End If
                                                        End If
                                                    Next
                                                    If linePos = splitColumns - 1 Then
                                                        posCounter = linePos
                                                    End If
                                                End If
                                            Else
                                                ' Outside quoted fields, a quote next to a separator
                                                ' is dropped and every other character is kept, so a
                                                ' first field written as "5000" with quotes still
                                                ' yields 5000.
                                                If posCounter > 0 And posCounter < splitColumns - 1 Then
                                                    If Not ((csvLine.Chars(posCounter - 1) = columnSeparator Or csvLine.Chars(posCounter + 1) = columnSeparator) And csvLine.Chars(posCounter) = Chr(34)) Then
                                                        tempString = tempString & csvLine.Chars(posCounter)
                                                    End If
                                                Else
                                                    ' At the first and last position of the line, quotes
                                                    ' are always dropped.
                                                    If csvLine.Chars(posCounter) <> Chr(34) Then
                                                        tempString = tempString & csvLine.Chars(posCounter)
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' A trailing empty field is added too, so "5000," has two
                                        ' fields.
                                        If tempString.Length > 0 OrElse csvLine.Chars(splitColumns - 1) = columnSeparator Then
                                            ReDim Preserve splitStrings(splitStrings.GetLength(0) + 1 - 1)
                                            splitStrings(splitStrings.GetLength(0) - 1) = tempString
                                            tempString = ""
                                        End If
                                    End If

                                    waitCounter = splitStrings.GetLength(0)
                                    ' Rows are numbered from 1, starting at the first row after
                                    ' the header, and these numbers are what appear in the error
                                    ' list.
                                    linesImported += 1
                                    ' A row whose field count differs from the header's is listed,
                                    ' for example "Errors in Rows:2, 5", and is not imported.
                                    If waitCounter <> totalItems Then
                                        If errorMessage = "" Then
                                            errorMessage = errorMessage & linesImported.ToString
                                        Else
                                            errorMessage = errorMessage & ", " & linesImported.ToString
                                        End If
                                    Else
                                        Try
                                            ' A blank or non-numeric port field makes
                                            ' Convert.ToInt32 throw, and that row number is added
                                            ' to the error list.
                                            convertNumber = Convert.ToInt32(splitStrings(columnNumber))
                                            convertSuccess = True
                                        Catch ex As Exception
                                            If errorMessage = "" Then
                                                errorMessage = errorMessage & linesImported.ToString
                                            Else
                                                errorMessage = errorMessage & ", " & linesImported.ToString
                                            End If
                                        End Try
                                        If convertSuccess = True Then
                                            ' A port that already exists is skipped and not
                                            ' counted in numberAdded.
                                            If m_ListOfServers.ContainsKey(convertNumber.ToString) = True Then

                                            Else
                                                m_ListOfServers.Add(convertNumber.ToString, convertNumber)
                                                m_ListOfUDPListeners.Add(convertNumber.ToString, New ClassUDPListener(convertNumber))
                                                numberAdded += 1
                                            End If
                                        End If
                                    End If
                                End If


                            Next
                        End SyncLock
                    End SyncLock
                End If
            End If

            endMessage = numberAdded.ToString & " Port Numbers Added"
            If errorMessage = "" Then
                returnStrings(0) = "Success"
                returnStrings(1) = endMessage
                Return returnStrings
            Else
                returnStrings(0) = "Error"
                ' Partial success still returns "Error": the row list is on one line, and the
                ' count of added ports follows after vbCrLf.
                returnStrings(1) = "Errors in Rows:" & errorMessage & vbCrLf & endMessage
                Return returnStrings
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: CSVImportPortNumbers: Main Exception: " & ex.Message)
            returnStrings(0) = "Error"
            returnStrings(1) = "Errors importing CSV File"
            Return returnStrings
        End Try
    End Function

    ''' <summary>
    ''' Returns the registered ports as strings with no header row, sorted as text, so "10000" comes
    ''' before "5000".
    ''' </summary>
    Friend Function CSVExportPortNumbers() As String()
        Try
            Dim sortedItems As New List(Of Object)
            Dim sortedStrings As New List(Of String)
            Dim s As String
            SyncLock m_ListOfServers
                For Each s In m_ListOfServers.Keys
                    sortedItems.Add(s)
                Next
                sortedItems.Sort()

                For Each s In sortedItems
                    sortedStrings.Add(s)
                Next
            End SyncLock

            Return sortedStrings.ToArray
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: CSVExportPortNumbers: Main Exception: " & ex.Message)
            Return {}
        End Try
    End Function

    Public Function RemovePortNumber(ByVal localPortNumber As Integer) As String()
        Try
            SyncLock m_ListOfUDPListeners
                SyncLock m_ListOfServers

                    If m_ListOfServers.ContainsKey(localPortNumber.ToString) = True Then
                        m_ListOfServers.Remove(localPortNumber.ToString)
                        ' The listener is stopped before it is dropped from the dictionary.
                        CType(m_ListOfUDPListeners(localPortNumber.ToString), ClassUDPListener).KillListener()
                        m_ListOfUDPListeners.Remove(localPortNumber.ToString)
                        Return New String() {"Success"}
                    Else
                        If m_LogErrors = True Then LogError("ClassUDPReceive: RemovePortNumber: Port number does not exist " & localPortNumber.ToString)
                        Return New String() {"Error", "Port number does not exist " & localPortNumber.ToString}
                    End If
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: RemovePortNumber: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error removing port number " & localPortNumber.ToString}
        End Try
    End Function
    ''' <summary>
    ''' Stops every listener while holding the listener lock, then clears both dictionaries under
    ''' both locks.
    ''' </summary>
    Public Sub RemoveAllPortNumbers()
        Try
            SyncLock m_ListOfUDPListeners
                For Each server As ClassUDPListener In m_ListOfUDPListeners.Values
                    server.KillListener()
                Next
                SyncLock m_ListOfServers
                    m_ListOfServers.Clear()
                    m_ListOfUDPListeners.Clear()
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: RemoveAllPortNumbers: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sorts the key strings outside the lock, so the order is textual, the same as the CSV export.
    ''' </summary>
    Public Function GetPortNames() As String()
        Try
            Dim sortedItems As New List(Of String)
            Dim s As String
            SyncLock m_ListOfServers
                For Each s In m_ListOfServers.Keys
                    sortedItems.Add(s)
                Next
            End SyncLock

            If sortedItems.Count > 0 Then
                sortedItems.Sort()
            End If

            Return sortedItems.ToArray
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: GetPortNames: Main Exception: " & ex.Message)
            Return {}
        End Try
    End Function
    ''' <summary>
    ''' The values follow the textual order of their keys, so ports 5000 and 10000 come back as
    ''' 10000, 5000.
    ''' </summary>
    Public Function GetPortNumbers() As Integer()
        Try
            Dim sortedItems As New List(Of String)
            Dim s As String
            Dim sortedOutput As New List(Of Integer)
            SyncLock m_ListOfServers
                For Each s In m_ListOfServers.Keys
                    sortedItems.Add(s)
                Next

                If sortedItems.Count > 0 Then
                    sortedItems.Sort()

                    For Each s In sortedItems
                        ' The boxed Object is converted to Integer at run time, which Option
                        ' Strict Off allows.
                        sortedOutput.Add(m_ListOfServers(s))
                    Next
                End If
            End SyncLock

            Return sortedOutput.ToArray
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: GetPortNumbers: Main Exception: " & ex.Message)
            Return {}
        End Try
    End Function
    ''' <summary>
    ''' Created with both times set to Infinite, so it does not fire until EnableReceive or the
    ''' deserializing constructor starts it; the callback runs on a thread-pool thread.
    ''' </summary>
    Private ReceiveTimer As New Timer(AddressOf ReceiveMessages, Nothing, Timeout.Infinite, Timeout.Infinite)
    Private ReceiveTimerIsEnabled As Boolean = False
    ''' <summary>
    ''' If a tick arrives while the previous pass is still running, the new tick returns at once
    ''' instead of running a second pass over the listeners.
    ''' </summary>
    Private m_InReceiveMessages As Boolean = False
    Private Sub ReceiveMessages(ByVal state As Object)
        If m_InReceiveMessages = False Then
            ' While RuntimeStarted is False, ticks do nothing, and the flag is left untouched.
            If RuntimeStarted = True Then
                m_InReceiveMessages = True
                Try
                    ' The listener lock is held for the whole pass, so adding or removing ports
                    ' waits until every listener has been visited.
                    SyncLock m_ListOfUDPListeners
                        Dim udp As ClassUDPListener
                        For Each udp In m_ListOfUDPListeners.Values
                            ' A new listener gets InitListener on one tick and ProcessData on
                            ' later ticks, once IsInitialized reports True.
                            If udp.IsInitialized = True Then
                                udp.ProcessData()
                            Else
                                udp.InitListener()
                            End If
                        Next
                    End SyncLock
                Catch ex As Exception
                    If m_LogErrors = True Then LogError("ClassUDPReceive: ReceiveMessages: Main Exception: " & ex.Message)
                End Try
                ' The flag is cleared after the Try, so an exception in one pass does not block
                ' later ticks.
                m_InReceiveMessages = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes version 1, EnableReceive, WatchdogRate, the port count, and then ports as
    ''' "ClientPortNumber0" through "ClientPortNumber" &amp; (count - 1), in dictionary order; an
    ''' exception is only logged, so the stream may hold only part of the entries.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim vNumber As Integer = 1
            Dim totalItems As Integer
            Dim loopItems As Integer
            Dim clientPortNumber As Integer

            info.AddValue("VersionNumber", vNumber)
            info.AddValue("EnableReceive", m_EnableReceive)
            info.AddValue("WatchdogRate", m_WatchdogRate)

            loopItems = 0
            SyncLock m_ListOfServers
                totalItems = m_ListOfServers.Count
                info.AddValue("NumberOfServers", totalItems)

                For Each clientPortNumber In m_ListOfServers.Values
                    info.AddValue("ClientPortNumber" & loopItems.ToString, clientPortNumber)
                    loopItems += 1
                Next
            End SyncLock
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Reads the same keys that GetObjectData writes, rebuilds a listener for each port, and then
    ''' starts or stops the timer to match the restored EnableReceive.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim loopCounter As Integer = 0
            Dim totalItems As Integer
            Dim clientPortNumber As Integer
            If info.GetInt32("VersionNumber") >= 1 Then
                m_EnableReceive = info.GetBoolean("EnableReceive")
                ' The field is set directly, so the property's lower bound of 2 is not applied to
                ' the restored value.
                m_WatchdogRate = info.GetDouble("WatchdogRate")
                SyncLock m_ListOfUDPListeners
                    SyncLock m_ListOfServers
                        m_ListOfServers.Clear()
                        For Each server As ClassUDPListener In m_ListOfUDPListeners.Values
                            server.KillListener()
                        Next
                        m_ListOfUDPListeners.Clear()

                        totalItems = info.GetInt32("NumberOfServers")
                        For loopCounter = 0 To totalItems - 1
                            clientPortNumber = info.GetInt32("ClientPortNumber" & loopCounter.ToString)
                            ' A repeated port in the stream makes Dictionary.Add throw; the Catch
                            ' then leaves the ports read so far and skips the timer setup below.
                            m_ListOfServers.Add(clientPortNumber.ToString, clientPortNumber)
                            m_ListOfUDPListeners.Add(clientPortNumber.ToString, New ClassUDPListener(clientPortNumber))
                        Next
                    End SyncLock
                End SyncLock

            End If
            ' Follows the same start and stop steps as the EnableReceive setter.
            If m_EnableReceive = True Then
                If ReceiveTimerIsEnabled = False Then
                    ReceiveTimerIsEnabled = True
                    ReceiveTimer.Change(100, 100)
                End If
            Else
                If ReceiveTimerIsEnabled = True Then
                    ReceiveTimerIsEnabled = False
                    ReceiveTimer.Change(-1, -1)
                End If
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPReceive: New: Main Exception: " & ex.Message)
        End Try
    End Sub
End Class


''' <summary>
''' Keeps the receive state for one stream: unparsed bytes, the payload being assembled, and the
''' position within a span of 60241 bytes.
''' </summary>
Public Class ClassUDPReceiveMessage
    ''' <summary>
    ''' -1 means no broadcast has started; a header with command ID 1 sets it.
    ''' </summary>
    Private m_LastOverallBroadcastNumber As Integer = -1
    Private m_LastMessageNumber As Integer = 0
    Private m_ExpectedTotalDataMessageLength As Integer = 0
    ''' <summary>
    ''' Bytes not yet parsed; AddBytes appends to the end, and GetClientData removes from the front.
    ''' </summary>
    Private rdata As New List(Of Byte)
    ''' <summary>
    ''' Payload bytes of the message being rebuilt, collected from the fragments that have arrived
    ''' so far.
    ''' </summary>
    Private fdata As New List(Of Byte)
    ''' <summary>
    ''' Counts the bytes removed since the last 60241-byte boundary and is reset to 0 when that
    ''' boundary is reached.
    ''' </summary>
    Private m_LastNumberRemoved As Integer = 0
    ''' <summary>
    ''' Only buffers the bytes; nothing is parsed until GetClientData is called.
    ''' </summary>
    Friend Sub AddBytes(ByVal receivedMessage As Byte())
        rdata.AddRange(receivedMessage)
    End Sub

    ''' <summary>
    ''' Each fragment is a header of eight Int32 values read with BitConverter at offsets 0 through
    ''' 28, followed by a payload. Fragments are consumed from rdata until a header or payload is
    ''' incomplete. Returns the last message completed during this call, or Nothing when none
    ''' completes.
    ''' </summary>
    Friend Function GetClientData() As Byte()
        Try
            Dim returnData() As Byte

            Dim vNumber As Integer
            Dim hLength As Integer
            Dim pLength As Integer
            Dim cmdID As Integer
            Dim broadcastNumber As Integer
            Dim totalDataMessageLength As Integer
            Dim delay As Double
            Dim crc As Integer

            Dim totalBytes As Integer

            Dim totalRemoved As Integer

            While rdata.Count > 0
                ' With fewer than 32 bytes buffered, no header can be read, so the bytes are kept
                ' for the next call.
                If rdata.Count < 32 Then
                    Exit While
                End If

                totalBytes = rdata.Count

                Dim hData(32) As Byte
                Array.Copy(rdata.GetRange(0, 32).ToArray, hData, 32)

                vNumber = BitConverter.ToInt32(hData, 0)
                hLength = BitConverter.ToInt32(hData, 4)

                ' The loop stops until the full header length, which may exceed 32 bytes, is
                ' buffered.
                If totalBytes < hLength Then
                    Exit While
                End If


                ' An invalid version or a header shorter than 32 bytes discards all buffered and
                ' assembled data and resets the counters.
                If vNumber < 1 Or hLength < 32 Then
                    fdata.Clear()
                    rdata.Clear()
                    m_LastNumberRemoved = 0
                    m_LastOverallBroadcastNumber = -1

                    Exit While
                End If

                cmdID = BitConverter.ToInt32(hData, 8)
                ' The delay is sent in tenths, so a raw 75 becomes 7.5; WatchdogRate is only ever
                ' raised here, never lowered.
                delay = Convert.ToDouble(BitConverter.ToInt32(hData, 12)) / 10
                If OASUDPReceive.m_UDPReceive.WatchdogRate < delay Then
                    OASUDPReceive.m_UDPReceive.WatchdogRate = delay
                End If
                broadcastNumber = BitConverter.ToInt32(hData, 16)
                pLength = BitConverter.ToInt32(hData, 20)
                totalDataMessageLength = BitConverter.ToInt32(hData, 24)
                crc = BitConverter.ToInt32(hData, 28)

                ' A negative length also discards everything and resets the state.
                If pLength < 0 Or totalDataMessageLength < 0 Then
                    fdata.Clear()
                    rdata.Clear()
                    m_LastNumberRemoved = 0
                    m_LastOverallBroadcastNumber = -1

                    Exit While
                End If

                ' Command ID 1 starts a new message. Any other fragment whose broadcast number
                ' differs from the current one drops the partial payload, and its own payload then
                ' starts a fresh buffer.
                If cmdID = 1 Then
                    fdata.Clear()
                    m_LastOverallBroadcastNumber = broadcastNumber
                Else
                    If m_LastOverallBroadcastNumber <> broadcastNumber Then
                        fdata.Clear()
                    End If
                End If

                ' This check comes after the broadcast handling, so a header whose payload has not
                ' yet arrived is applied again on the next call; repeating a command-1 clear is
                ' harmless.
                If hLength + pLength > totalBytes Then
                    Exit While
                End If

                ' CLng keeps the sum from overflowing; with a total of 100, 80 bytes held and a
                ' 30-byte payload, 110 exceeds 100, so the partial message is dropped.
                If fdata.Count + CLng(pLength) > totalDataMessageLength Then
                    fdata.Clear()
                Else
                    ' The payload starts at hLength, so any header bytes past the first 32 are
                    ' skipped.
                    fdata.AddRange(rdata.GetRange(hLength, pLength))
                End If

                totalRemoved = hLength + pLength

                If m_LastNumberRemoved >= 60241 Then
                    m_LastNumberRemoved = 0
                End If
                ' When the buffer reaches the end of the current span, the code checks whether
                ' another header with a version of 1 or more begins right after this fragment
                ' inside the span. If none does, the rest of the span is removed too: at 60000
                ' bytes into the span, 241 bytes are removed and the count restarts at 0.
                If rdata.Count >= 60241 - m_LastNumberRemoved Then

                    ' Fewer than 32 bytes left in the span after this fragment hold no header, so
                    ' they are read as filler.
                    vNumber = 0
                    If 60241 - m_LastNumberRemoved - totalRemoved >= 32 Then
                        Array.Copy(rdata.GetRange(hLength + pLength, 32).ToArray, hData, 32)

                        vNumber = BitConverter.ToInt32(hData, 0)
                    End If

                    If vNumber < 1 Then
                        If m_LastNumberRemoved < 60241 Then
                            totalRemoved = 60241 - m_LastNumberRemoved
                        Else
                            totalRemoved = 60241
                        End If

                        m_LastNumberRemoved = 0
                    End If
                Else
                    m_LastNumberRemoved += totalRemoved
                End If

                ' Removes this fragment, plus any filler up to the span boundary.
                rdata.RemoveRange(0, totalRemoved)

                ' A message is complete only when the payload length equals the announced total
                ' exactly; a total of 0 yields an empty array.
                If fdata.Count = totalDataMessageLength Then
                    returnData = fdata.ToArray
                    fdata.Clear()
                End If
            End While
            Return returnData
        Catch ex As Exception
            ' After any exception, both buffers and the span count are reset, and the call returns
            ' Nothing.
            rdata.Clear()
            fdata.Clear()
            m_LastNumberRemoved = 0
            If m_LogErrors = True Then LogError("ClassUDPReceiveMessage: GetClientData: Main Exception: " & ex.Message)
        End Try
        Return Nothing

    End Function
End Class
