' Turns one delimited text row of a driver-interface import into a new or updated entry in
' DriverInterfaceManager.Instance.m_DriverInterfaces. ProcessDataRow splits state.DBString into
' DataStrings, rejects the row if its field count differs from the header, then runs a long, fixed
' sequence of mappings. Each mapping copies, flag-converts or number-converts one cell into the
' ValuesArray slot named by its Send*Index. After every cell is placed,
' ClassDriverInterface.oBIXNameRefusal can veto the row. Otherwise the name chooses between
' SetProperties on the existing interface and a new ClassDriverInterface built from
' ParameterTypeStrings and ValuesArray. Before the first call the caller must prepare the index
' pairs, a ValuesArray large enough for every Send index, and NumberOfHeaderColumns, and it reads
' results back from the same state object.
#Region "Imports"
Imports System.Threading
Imports System.Text.Json
Imports Microsoft.Data.SqlClient

Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.IO.Ports
Imports System.Runtime.Serialization.Formatters
Imports UaClientApi

Imports System.Collections.Concurrent
Imports System.Net.Security
Imports System.Globalization
Imports Confluent.Kafka
Imports Microsoft.Azure.Devices.Client
Imports System.Text.RegularExpressions
Imports System.Math
Imports Confluent.Kafka.Admin
Imports Confluent.Kafka.Extensions.Diagnostics
Imports Azure.Core
Imports MTConnect
Imports MTConnect.Clients
Imports MTConnect.Clients.Rest
Imports System.Buffers.Text
Imports System.Security.Cryptography
Imports CIPLibrary.CIPProtocol
#End Region

Partial Class OASDrivers

#Region "Process Row"
    ''' <summary>
    ''' Parses one text row in state.DBString, maps each imported column to its slot in
    ''' state.ValuesArray, then creates or updates the driver interface named in the row. state is
    ''' shared by every row of the import, so RowIndex, ErrorString, Refusals and the added/updated
    ''' counters keep growing across calls. A bad numeric or enum cell does not stop the row. Only a
    ''' column-count mismatch or a name refusal skips it.
    ''' </summary>
    Private Shared Sub ProcessDataRow(ByRef state As ClassCSVImportState, localSepString As String)

        ' An empty separator returns before RowIndex is incremented, so the row is neither
        ' numbered nor listed in ErrorString.
        If localSepString.Length = 0 Then Return ' Nothing has been set for local separator char so cannot parse string
        ' Only the first character is used. A separator string of "; " splits on ';' alone, and
        ' the space stays at the start of the next field.
        Dim localSepChar As Char = localSepString.Chars(0)

        ' ---- Split Row on Local Separator but do not separate strings within quotes ----
        Dim fields As New List(Of String)
        ' One builder holds the characters of the field being read. It is emptied at each unquoted
        ' separator, so when the loop ends it holds only the last field, which is added after the
        ' loop.
        Dim sb As New Text.StringBuilder
        ' Starts False on every call, so a quote left open at the end of one row never carries
        ' into the next row's parsing.
        Dim inQuotes As Boolean = False

        ' A manual cursor is used instead of a For index because the escaped-quote branch has to
        ' step over two characters at once, while every other branch steps over one.
        Dim i As Integer = 0
        ' Every branch below advances i by one or two and then continues, so any new branch must
        ' also advance i or the loop never ends.
        While i < state.DBString.Length
            ' Reads one Char at a time, so only single characters are recognised as quote or
            ' separator. A separator of two or more characters cannot be expressed here.
            Dim ch As Char = state.DBString(i)

            ' The two branches form a two-state machine. Outside quotes, both the quote and the
            ' separator are special. Inside, only the quote is, and it either escapes a second
            ' quote or ends the quoted run.
            If inQuotes Then
                ' Inside quotes only a double quote is special. The separator and every other
                ' character are copied as text, so "a;b" with ';' as separator gives one field,
                ' a;b.
                If ch = """"c Then
                    ' Handle escaped quotes (two double-quotes inside)
                    If i + 1 < state.DBString.Length AndAlso state.DBString(i + 1) = """"c Then
                        ' Trace for "a""b": the opening quote sets inQuotes, then a is copied. At
                        ' the next quote the lookahead finds a second quote, so one quote is
                        ' appended and the run stays open. b is copied, and the final quote closes
                        ' the run, giving a"b.
                        sb.Append(""""c)
                        ' Skips both quotes of the pair and appends one, so "x""y" gives x"y.
                        i += 2
                        ' inQuotes is left True, so characters after the escaped pair are still
                        ' read as quoted text.
                        Continue While
                    Else
                        ' The closing quote is dropped but the field stays open. Text after it, up
                        ' to the next separator, joins the same field, so "ab"c;d gives the fields
                        ' abc and d.
                        inQuotes = False
                        ' Skips the closing quote itself. It is never appended, so a cell written
                        ' as "x" yields x without its quotes.
                        i += 1
                        Continue While
                    End If
                Else
                    ' Inside quotes, every character that is not a quote is kept as is. A carriage
                    ' return or line feed that is present in DBString therefore stays in the
                    ' field, and so does the separator.
                    sb.Append(ch)
                    i += 1
                    Continue While
                End If
            Else
                ' A quote opens a quoted run even in the middle of a field, so x"y;z" gives the
                ' single field xy;z. A lone pair "" outside quotes opens and closes at once and
                ' adds nothing to the field.
                If ch = """"c Then
                    ' The opening quote is consumed without being copied. This keeps quoted and
                    ' unquoted spellings of the same value identical, so "abc" and abc both give
                    ' abc.
                    inQuotes = True
                    i += 1
                    Continue While
                ElseIf ch = localSepChar Then
                    ' ToString must run before Clear because the same builder is reused for every
                    ' field.
                    fields.Add(sb.ToString())
                    ' After the field has been stored, Clear sets the builder's length to zero, so
                    ' the next field starts empty while the same builder object is reused.
                    sb.Clear()
                    ' Moves past the separator. Two separators in a row therefore produce an empty
                    ' field between them, so a;;b gives three fields, the middle one empty.
                    i += 1
                    Continue While
                Else
                    ' Fields are never trimmed. Convert.ToInt32 tolerates surrounding spaces, so "
                    ' 502" still reads as 502. The flag checks compare exactly, so " 1" or "TRUE "
                    ' counts as False.
                    sb.Append(ch)
                    ' Ordinary characters outside quotes, spaces included, are copied one by one,
                    ' so a cell's text reaches DataStrings exactly as written, apart from quote
                    ' handling.
                    i += 1
                    Continue While
                End If
            End If
        End While

        ' Add last field, can go through quotes except for very last quote, adding to last field
        fields.Add(sb.ToString())
        ' The final field is always added, even when empty. A trailing separator in a;b; gives
        ' three fields, and an empty row gives one empty field. An unterminated quote runs to the
        ' end of the row, so every remaining separator ends up inside this last field.
        state.DataStrings = fields.ToArray()
        ' Counts fields after quote handling, so separators inside quotes do not add columns.
        state.NumberOfColumns = state.DataStrings.GetLength(0)

        ' Incremented before any check, so a rejected row still uses up a number. This is the
        ' number written to ErrorString, the log and Refusals, and every call that passes the
        ' separator check advances it by exactly one.
        state.RowIndex += 1

        ' ---------------- Check row can be added to states ----------------
        If state.NumberOfColumns <> state.NumberOfHeaderColumns Then
            ' A row whose field count differs from the header is skipped with no log entry; only
            ' its number is recorded. ErrorString is a ", " separated list such as "3, 7", and the
            ' first entry has no leading separator. A row can appear more than once in it when
            ' several of its cells fail.
            If state.ErrorString = "" Then
                ' The first failing row is written without a leading separator. With ErrorString
                ' empty and RowIndex 5, the result is "5".
                state.ErrorString += state.RowIndex.ToString()
            Else
                ' Later entries are appended behind ", ". If ErrorString is "5" and row 9 fails
                ' twice, once here and once for a cell, it becomes "5, 9, 9".
                state.ErrorString += ", " & state.RowIndex.ToString()
            End If
            ' Returns before any value or driver interface is touched, so nothing is created or
            ' updated and neither counter changes.
            Exit Sub
        End If

        ' ---------------- Make Import to Driver Interfaces ----------------

        state.DBName = state.DataStrings(state.NameIndex)
        ' The name column has no Send*Index guard, so NameIndex and SendNameIndex must always
        ' point at real columns. DBName is the dictionary key for the create-or-update step at the
        ' end. An empty name cell is passed on as "".
        state.ValuesArray(state.SendNameIndex) = state.DBName

        ' A Send*Index below zero means the property is not sent, and its column is ignored. When
        ' it is zero or more, the matching source index must lie within DataStrings. The
        ' column-count check above only guarantees that the row has as many fields as the header.
        If state.SendDriverIndex >= 0 Then state.ValuesArray(state.SendDriverIndex) = state.DataStrings(state.DriverIndex)
        ' Once SendEnableIndex is zero or more, EnableIndex is used without its own check. The two
        ' fields must be set together by whoever prepares state.
        If state.SendEnableIndex >= 0 Then
            ' Flag rule used for every boolean column in this method: only "1", or "true" in any
            ' letter case, is True. Everything else, including "yes", "-1", "0" and an empty cell,
            ' is False with no log entry and no row flag.
            If state.DataStrings(state.EnableIndex) = "1" Or state.DataStrings(state.EnableIndex).ToUpper = "TRUE" Then
                ' A Boolean value is stored in the slot, not the cell text, so the interface
                ' receives True or False for this column whatever spelling the file used.
                state.ValuesArray(state.SendEnableIndex) = True
            Else
                ' The else branch also writes the slot, so a flag column always overwrites
                ' whatever the previous row left there.
                state.ValuesArray(state.SendEnableIndex) = False
            End If
        End If
        If state.SendEnableByTagIndex >= 0 Then
            ' VB's Or evaluates both sides, so ToUpper runs even when the cell is "1". Every field
            ' comes from StringBuilder.ToString and is never Nothing, so the call cannot fail on a
            ' missing cell.
            If state.DataStrings(state.EnableByTagIndex) = "1" Or state.DataStrings(state.EnableByTagIndex).ToUpper = "TRUE" Then
                ' Example: "TRUE", "true" and "True" all give True, while "T" or "on" gives False.
                state.ValuesArray(state.SendEnableByTagIndex) = True
            Else
                state.ValuesArray(state.SendEnableByTagIndex) = False
            End If
        End If
        ' The tag text is copied even when the enable-by-tag flag in the previous block is False.
        ' The two columns are stored independently.
        If state.SendEnableTagIndex >= 0 Then state.ValuesArray(state.SendEnableTagIndex) = state.DataStrings(state.EnableTagIndex)
        If state.SendGoodQualityWhenDisabledIndex >= 0 Then
            ' "0" and "1" are the only numeric spellings this rule knows. "2" or "01" gives False,
            ' because the comparison with "1" is exact.
            If state.DataStrings(state.GoodQualityWhenDisabledIndex) = "1" Or state.DataStrings(state.GoodQualityWhenDisabledIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendGoodQualityWhenDisabledIndex) = True
            Else
                state.ValuesArray(state.SendGoodQualityWhenDisabledIndex) = False
            End If
        End If

        ' Each communication statistic arrives as a flag column plus a tag-name column. The flag
        ' follows the rule above, and the tag name is copied as text without any check that the
        ' tag exists.
        If state.SendComm_BadIndex >= 0 Then
            ' The statistic's flag and its tag column are written independently. A tag name is
            ' therefore stored even when this flag resolves to False, and the reverse also holds.
            If state.DataStrings(state.Comm_BadIndex) = "1" Or state.DataStrings(state.Comm_BadIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_BadIndex) = True
            Else
                state.ValuesArray(state.SendComm_BadIndex) = False
            End If
        End If
        ' An empty cell stores "" as the tag name for the bad-communication statistic, replacing
        ' whatever the previous row held in this slot.
        If state.SendComm_BadTagIndex >= 0 Then state.ValuesArray(state.SendComm_BadTagIndex) = state.DataStrings(state.Comm_BadTagIndex)
        If state.SendComm_GoodIndex >= 0 Then
            ' Same rule as every flag: " true" with a leading space gives False, because the text
            ' is not trimmed before the comparison.
            If state.DataStrings(state.Comm_GoodIndex) = "1" Or state.DataStrings(state.Comm_GoodIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_GoodIndex) = True
            Else
                state.ValuesArray(state.SendComm_GoodIndex) = False
            End If
        End If
        ' Tag text goes into the slot unchanged, so a tag path that contains the separator
        ' character must be quoted in the file to stay in this column.
        If state.SendComm_GoodTagIndex >= 0 Then state.ValuesArray(state.SendComm_GoodTagIndex) = state.DataStrings(state.Comm_GoodTagIndex)
        If state.SendComm_BufferingIndex >= 0 Then
            ' A cell of "false", "0" or nothing at all gives False.
            If state.DataStrings(state.Comm_BufferingIndex) = "1" Or state.DataStrings(state.Comm_BufferingIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_BufferingIndex) = True
            Else
                state.ValuesArray(state.SendComm_BufferingIndex) = False
            End If
        End If
        ' Copied verbatim, like the other tag-name columns in this group.
        If state.SendComm_BufferingTagIndex >= 0 Then state.ValuesArray(state.SendComm_BufferingTagIndex) = state.DataStrings(state.Comm_BufferingTagIndex)

        If state.SendComm_BadCountIndex >= 0 Then
            ' Example: "1" gives True and "1.0" gives False, because the comparison is on text,
            ' not on a number.
            If state.DataStrings(state.Comm_BadCountIndex) = "1" Or state.DataStrings(state.Comm_BadCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_BadCountIndex) = True
            Else
                state.ValuesArray(state.SendComm_BadCountIndex) = False
            End If
        End If
        ' Copied verbatim; an empty tag name is stored as "".
        If state.SendComm_BadCountTagIndex >= 0 Then state.ValuesArray(state.SendComm_BadCountTagIndex) = state.DataStrings(state.Comm_BadCountTagIndex)
        If state.SendComm_BadReadCountIndex >= 0 Then
            ' The flag rule again: only "1" or a case-insensitive "true" sets True.
            If state.DataStrings(state.Comm_BadReadCountIndex) = "1" Or state.DataStrings(state.Comm_BadReadCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_BadReadCountIndex) = True
            Else
                state.ValuesArray(state.SendComm_BadReadCountIndex) = False
            End If
        End If
        ' Copied verbatim.
        If state.SendComm_BadReadCountTagIndex >= 0 Then state.ValuesArray(state.SendComm_BadReadCountTagIndex) = state.DataStrings(state.Comm_BadReadCountTagIndex)
        If state.SendComm_BadTimeIndex >= 0 Then
            ' The flag rule again, so "Yes" gives False.
            If state.DataStrings(state.Comm_BadTimeIndex) = "1" Or state.DataStrings(state.Comm_BadTimeIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_BadTimeIndex) = True
            Else
                state.ValuesArray(state.SendComm_BadTimeIndex) = False
            End If
        End If
        ' Copied verbatim as the tag for the bad-time statistic.
        If state.SendComm_BadTimeTagIndex >= 0 Then state.ValuesArray(state.SendComm_BadTimeTagIndex) = state.DataStrings(state.Comm_BadTimeTagIndex)
        If state.SendComm_BadWriteCountIndex >= 0 Then
            ' The flag rule again.
            If state.DataStrings(state.Comm_BadWriteCountIndex) = "1" Or state.DataStrings(state.Comm_BadWriteCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_BadWriteCountIndex) = True
            Else
                state.ValuesArray(state.SendComm_BadWriteCountIndex) = False
            End If
        End If
        ' Copied verbatim.
        If state.SendComm_BadWriteCountTagIndex >= 0 Then state.ValuesArray(state.SendComm_BadWriteCountTagIndex) = state.DataStrings(state.Comm_BadWriteCountTagIndex)
        If state.SendComm_GoodCountIndex >= 0 Then
            ' The flag rule again.
            If state.DataStrings(state.Comm_GoodCountIndex) = "1" Or state.DataStrings(state.Comm_GoodCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_GoodCountIndex) = True
            Else
                state.ValuesArray(state.SendComm_GoodCountIndex) = False
            End If
        End If
        ' Copied verbatim.
        If state.SendComm_GoodCountTagIndex >= 0 Then state.ValuesArray(state.SendComm_GoodCountTagIndex) = state.DataStrings(state.Comm_GoodCountTagIndex)
        If state.SendComm_GoodReadCountIndex >= 0 Then
            ' The flag rule again.
            If state.DataStrings(state.Comm_GoodReadCountIndex) = "1" Or state.DataStrings(state.Comm_GoodReadCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_GoodReadCountIndex) = True
            Else
                state.ValuesArray(state.SendComm_GoodReadCountIndex) = False
            End If
        End If
        ' Copied verbatim.
        If state.SendComm_GoodReadCountTagIndex >= 0 Then state.ValuesArray(state.SendComm_GoodReadCountTagIndex) = state.DataStrings(state.Comm_GoodReadCountTagIndex)
        If state.SendComm_GoodTimeIndex >= 0 Then
            ' The flag rule again.
            If state.DataStrings(state.Comm_GoodTimeIndex) = "1" Or state.DataStrings(state.Comm_GoodTimeIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_GoodTimeIndex) = True
            Else
                state.ValuesArray(state.SendComm_GoodTimeIndex) = False
            End If
        End If
        ' Copied verbatim.
        If state.SendComm_GoodTimeTagIndex >= 0 Then state.ValuesArray(state.SendComm_GoodTimeTagIndex) = state.DataStrings(state.Comm_GoodTimeTagIndex)
        If state.SendComm_GoodWriteCountIndex >= 0 Then
            ' The flag rule again.
            If state.DataStrings(state.Comm_GoodWriteCountIndex) = "1" Or state.DataStrings(state.Comm_GoodWriteCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_GoodWriteCountIndex) = True
            Else
                state.ValuesArray(state.SendComm_GoodWriteCountIndex) = False
            End If
        End If
        ' Copied verbatim.
        If state.SendComm_GoodWriteCountTagIndex >= 0 Then state.ValuesArray(state.SendComm_GoodWriteCountTagIndex) = state.DataStrings(state.Comm_GoodWriteCountTagIndex)
        If state.SendComm_CountResetIndex >= 0 Then
            ' The count-reset flag uses the same rule, so only "1" or "true" in any case enables
            ' it.
            If state.DataStrings(state.Comm_CountResetIndex) = "1" Or state.DataStrings(state.Comm_CountResetIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendComm_CountResetIndex) = True
            Else
                state.ValuesArray(state.SendComm_CountResetIndex) = False
            End If
        End If
        ' Copied verbatim. This ends the communication-statistic pairs.
        If state.SendComm_CountResetTagIndex >= 0 Then state.ValuesArray(state.SendComm_CountResetTagIndex) = state.DataStrings(state.Comm_CountResetTagIndex)

        ' The connection text is not checked against a list of allowed values, so a misspelt value
        ' reaches ClassDriverInterface exactly as written.
        If state.SendConnectionIndex >= 0 Then state.ValuesArray(state.SendConnectionIndex) = state.DataStrings(state.ConnectionIndex)
        ' Simulation is stored as text here. The Simulate column further down is a flag converted
        ' by the "1"/TRUE rule, and the two are handled independently.
        If state.SendSimulationIndex >= 0 Then state.ValuesArray(state.SendSimulationIndex) = state.DataStrings(state.SimulationIndex)
        ' The address is not parsed, so host names, dotted addresses and IPv6 text are all passed
        ' on unchanged, spaces included.
        If state.SendIPAddressIndex >= 0 Then state.ValuesArray(state.SendIPAddressIndex) = state.DataStrings(state.IPAddressIndex)
        ' Machine name text is passed on unchanged.
        If state.SendMachineNameIndex >= 0 Then state.ValuesArray(state.SendMachineNameIndex) = state.DataStrings(state.MachineNameIndex)
        ' Every numeric block from here on has the same shape. A local is preset to the fallback,
        ' a Try overwrites it, and one assignment after End Try writes the slot, so the slot holds
        ' exactly one of those two values.
        If state.SendTCPPortNumberIndex >= 0 Then
            ' Falls back to 502 when the cell cannot be read as a whole Int32: empty, text, a
            ' fraction such as "502.5", or an overflow such as "99999999999". The failure is
            ' logged when m_LogErrors is set, and the row number is appended to ErrorString, but
            ' the row is still imported. No range check follows, so "70000" or "-1" is stored as
            ' given.
            Dim localInt As Integer = 502
            Try
                ' Convert.ToInt32(String) parses with the current culture and allows surrounding
                ' spaces and a leading sign, so "+502" reads as 502. A group separator is not
                ' allowed, so "1,000" fails.
                localInt = Convert.ToInt32(state.DataStrings(state.TCPPortNumberIndex))
            Catch ex As Exception
                ' The log line names the column but not the rejected text. RowIndex has already
                ' been incremented for this row, so the number matches the ErrorString entry.
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " TCP Port Number is invalid")
                If state.ErrorString = "" Then
                    ' Only the row number is recorded, not the column. A row whose port and
                    ' retries both fail appears twice in succession.
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' Assigned on both paths, so the slot never keeps an earlier value.
            state.ValuesArray(state.SendTCPPortNumberIndex) = localInt
        End If
        ' Serial port numbers follow the TCP port pattern. Zero and negative values are stored as
        ' given.
        If state.SendSerialPortNumberIndex >= 0 Then
            ' Same pattern as the TCP port, with 1 as the fallback.
            Dim localInt As Integer = 1
            Try
                ' A cell such as "COM3" is not a whole number, so it fails here and imports as the
                ' fallback of 1.
                localInt = Convert.ToInt32(state.DataStrings(state.SerialPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Serial Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If

            End Try
            ' Written on both the success and the failure path, so the previous row's value never
            ' survives in this slot.
            state.ValuesArray(state.SendSerialPortNumberIndex) = localInt
        End If
        ' The port name is text and passes through unchanged, unlike the port number in the block
        ' above.
        If state.SendSerialPortNameIndex >= 0 Then state.ValuesArray(state.SendSerialPortNameIndex) = state.DataStrings(state.SerialPortNameIndex)
        ' Serial type text is copied verbatim.
        If state.SendSerialTypeIndex >= 0 Then state.ValuesArray(state.SendSerialTypeIndex) = state.DataStrings(state.SerialTypeIndex)
        ' The Modbus Ethernet type is copied verbatim.
        If state.SendModbusEthernetTypeIndex >= 0 Then state.ValuesArray(state.SendModbusEthernetTypeIndex) = state.DataStrings(state.ModbusEthernetTypeIndex)
        ' The cell holds only the number, and the prefix is added here, so "9600" becomes
        ' "BaudRate_9600". A cell that already has the prefix becomes "BaudRate_BaudRate_9600",
        ' and an empty cell becomes "BaudRate_". Neither case is checked at this point.
        If state.SendBaudRateIndex >= 0 Then state.ValuesArray(state.SendBaudRateIndex) = "BaudRate_" & state.DataStrings(state.BaudRateIndex)
        ' Same prefix rule, so "8" becomes "DataBits_8". Parity and stop bits below are copied
        ' without any prefix.
        If state.SendDataBitsIndex >= 0 Then state.ValuesArray(state.SendDataBitsIndex) = "DataBits_" & state.DataStrings(state.DataBitsIndex)
        ' Parity is copied verbatim, so the cell must hold the complete text, because no prefix is
        ' added.
        If state.SendParityIndex >= 0 Then state.ValuesArray(state.SendParityIndex) = state.DataStrings(state.ParityIndex)
        ' Stop bits are copied verbatim.
        If state.SendStopBitsIndex >= 0 Then state.ValuesArray(state.SendStopBitsIndex) = state.DataStrings(state.StopBitsIndex)
        If state.SendNumberOfRetriesIndex >= 0 Then
            ' Retries fall back to 3. Zero and negative values are accepted as written.
            Dim localInt As Integer = 3
            Try
                ' "3.0" fails Convert.ToInt32 and falls back to 3, which matches by chance. "2.0"
                ' also becomes 3, not 2, and the row is flagged.
                localInt = Convert.ToInt32(state.DataStrings(state.NumberOfRetriesIndex))
            Catch ex As Exception
                ' The log text names the retries column, so the message identifies which of the
                ' row's cells failed even though ErrorString does not.
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Number of Retries is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer, whether it was parsed or the fallback.
            state.ValuesArray(state.SendNumberOfRetriesIndex) = localInt
        End If
        If state.SendNumberOfBadMessagesToOfflineIndex >= 0 Then
            ' Also falls back to 3, with its own log text.
            Dim localInt As Integer = 3
            Try
                ' Example: "5" gives 5, while "five" gives 3 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.NumberOfBadMessagesToOfflineIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Number of Bad Messages To Offline is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendNumberOfBadMessagesToOfflineIndex) = localInt
        End If
        If state.SendOfflineOnErrorIndex >= 0 Then
            ' Offline-on-error is a flag column, so "1" or "true" in any case sets True and
            ' anything else sets False.
            If state.DataStrings(state.OfflineOnErrorIndex) = "1" Or state.DataStrings(state.OfflineOnErrorIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendOfflineOnErrorIndex) = True
            Else
                state.ValuesArray(state.SendOfflineOnErrorIndex) = False
            End If
        End If
        ' Falls back to 60 when the cell cannot be read as a number. Fractions are accepted,
        ' unlike the Int32 fields.
        If state.SendCheckToReturnToOnlineRateIndex >= 0 Then
            ' Preset so that a failed conversion leaves 60 in the slot.
            Dim localDouble As Double = 60
            Try
                ' The type test, the '.' test and the conversions all sit inside one Try, so any
                ' failure in them ends at the catch below with the fallback intact.
                If state.DataStrings(state.CheckToReturnToOnlineRateIndex).GetType Is GetType(String) Then
                    ' A cell containing '.' is read with en-US rules, so "0.5" means one half
                    ' whatever the system culture. Without a '.', the current culture applies.
                    ' Under en-US, "0,5" reads as 5 because the comma is taken as a thousands
                    ' separator. Under a culture with a decimal comma, the same text reads as 0.5.
                    If CType(state.DataStrings(state.CheckToReturnToOnlineRateIndex), String).Contains("."c) Then
                        ' The second argument asks CultureInfo to honour user overrides. They only
                        ' take effect when en-US is also the current user's culture, so the en-US
                        ' rules can differ between machines in that case.
                        Dim us_culture As New System.Globalization.CultureInfo("en-US", True)
                        ' en-US also accepts thousands commas before the point, so "1,200.5" reads
                        ' as 1200.5.
                        localDouble = Convert.ToDouble(state.DataStrings(state.CheckToReturnToOnlineRateIndex), us_culture)
                    Else
                        ' This path has no '.' at all, so plain whole numbers such as "60" read
                        ' the same under any culture. Exponent forms such as "6e1" are also
                        ' accepted and give 60.
                        localDouble = Convert.ToDouble(state.DataStrings(state.CheckToReturnToOnlineRateIndex))
                    End If
                Else
                    localDouble = Convert.ToDouble(state.DataStrings(state.CheckToReturnToOnlineRateIndex))
                End If
            Catch ex As Exception
                ' Logged and flagged like the Int32 columns. Unlike them, a fractional cell such
                ' as "0.5" is accepted here, not rejected.
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Check to Return Online Rate is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored even for whole numbers, so "60" goes into the slot as 60.0 of
            ' type Double, not as an Integer.
            state.ValuesArray(state.SendCheckToReturnToOnlineRateIndex) = localDouble
        End If
        ' Processor, link-type and AB driver text is copied verbatim, with no validation here.
        If state.SendABLogixProcessorTypeIndex >= 0 Then state.ValuesArray(state.SendABLogixProcessorTypeIndex) = state.DataStrings(state.ABLogixProcessorTypeIndex)
        ' Processor type text is copied verbatim.
        If state.SendABClassicProcessorTypeIndex >= 0 Then state.ValuesArray(state.SendABClassicProcessorTypeIndex) = state.DataStrings(state.ABClassicProcessorTypeIndex)
        ' Copied verbatim.
        If state.SendSiemensProcessorTypeIndex >= 0 Then state.ValuesArray(state.SendSiemensProcessorTypeIndex) = state.DataStrings(state.SiemensProcessorTypeIndex)
        ' Link type text is copied verbatim.
        If state.SendSiemensLinkTypeIndex >= 0 Then state.ValuesArray(state.SendSiemensLinkTypeIndex) = state.DataStrings(state.SiemensLinkTypeIndex)
        ' Backplane accepts whole numbers only, so "1.0" or "0x1" fails and imports as 1.
        If state.SendBackplaneIndex >= 0 Then
            ' Backplane falls back to 1. The slot below falls back to 0.
            Dim localInt As Integer = 1
            Try
                ' A leading "+" and surrounding spaces are accepted by Convert.ToInt32, so " +2 "
                ' reads as 2.
                localInt = Convert.ToInt32(state.DataStrings(state.BackplaneIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Backplane is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendBackplaneIndex) = localInt
        End If
        ' Slot 0 is both the fallback and a valid explicit value, so a row flagged for a bad slot
        ' cell and a row whose cell is "0" import the same slot number.
        If state.SendSlotIndex >= 0 Then
            Dim localInt As Integer = 0
            Try
                ' Negative values such as "-1" convert without error and are stored as given.
                localInt = Convert.ToInt32(state.DataStrings(state.SlotIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Slot is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSlotIndex) = localInt
        End If
        ' The rack column follows the same Int32 pattern, with its own log text.
        If state.SendSiemensRackIndex >= 0 Then
            ' Siemens rack and slot both fall back to 0.
            Dim localInt As Integer = 0
            Try
                ' Example: "0" gives 0, while "R0" fails, imports as 0 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.SiemensRackIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Siemens Rack is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSiemensRackIndex) = localInt
        End If
        If state.SendSiemensSlotIndex >= 0 Then
            Dim localInt As Integer = 0
            Try
                ' The Siemens slot falls back to 0, like the rack, and accepts negatives as
                ' written.
                localInt = Convert.ToInt32(state.DataStrings(state.SiemensSlotIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Siemens Slot is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSiemensSlotIndex) = localInt
        End If
        If state.SendSimulateIndex >= 0 Then
            ' Simulate uses the flag rule, so "yes" stores False.
            If state.DataStrings(state.SimulateIndex) = "1" Or state.DataStrings(state.SimulateIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSimulateIndex) = True
            Else
                state.ValuesArray(state.SendSimulateIndex) = False
            End If
        End If
        If state.SendGatewayIndex >= 0 Then
            ' Gateway is a flag column, so only "1" or "true" in any case stores True.
            If state.DataStrings(state.GatewayIndex) = "1" Or state.DataStrings(state.GatewayIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendGatewayIndex) = True
            Else
                state.ValuesArray(state.SendGatewayIndex) = False
            End If
        End If
        ' AB driver text is copied verbatim.
        If state.SendABDriverIndex >= 0 Then state.ValuesArray(state.SendABDriverIndex) = state.DataStrings(state.ABDriverIndex)
        If state.SendTransactionTimeoutIndex >= 0 Then
            ' Falls back to 1000; the connection timeout below falls back to 2500.
            Dim localInt As Integer = 1000
            Try
                ' Timeouts must be whole numbers. "1000.0" fails and imports as 1000, the
                ' fallback, and "1.5e3" fails as well.
                localInt = Convert.ToInt32(state.DataStrings(state.TransactionTimeoutIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Transaction Timeout is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendTransactionTimeoutIndex) = localInt
        End If
        If state.SendConnectionTimeoutIndex >= 0 Then
            Dim localInt As Integer = 2500
            Try
                ' Example: "5000" gives 5000, while an empty cell gives 2500 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.ConnectionTimeoutIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Connection Timeout is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendConnectionTimeoutIndex) = localInt
        End If
        If state.SendAB_CSP_TCPPortNumberIndex >= 0 Then
            ' The AB port fields fall back to 2222 here and to 44818 for EIP below.
            Dim localInt As Integer = 2222
            Try
                ' Values above 65535 are still accepted, because nothing here checks the range of
                ' a port.
                localInt = Convert.ToInt32(state.DataStrings(state.AB_CSP_TCPPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " AB CSP TCP Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendAB_CSP_TCPPortNumberIndex) = localInt
        End If
        If state.SendAB_EIP_TCPPortNumberIndex >= 0 Then
            Dim localInt As Integer = 44818
            Try
                ' "44818" is read as a plain Int32. Text such as "0xAF12" is not hex-parsed and
                ' falls back.
                localInt = Convert.ToInt32(state.DataStrings(state.AB_EIP_TCPPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " AB EIP TCP Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendAB_EIP_TCPPortNumberIndex) = localInt
        End If

        If state.SendSSLIndex >= 0 Then
            ' SSL is a flag column, so only "1" or "true" in any case turns it on.
            If state.DataStrings(state.SSLIndex) = "1" Or state.DataStrings(state.SSLIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSSLIndex) = True
            Else
                state.ValuesArray(state.SendSSLIndex) = False
            End If
        End If
        ' TLS version text is copied as written and is not matched against any list of protocol
        ' names here.
        If state.SendTLSVersionIndex >= 0 Then state.ValuesArray(state.SendTLSVersionIndex) = state.DataStrings(state.TLSVersionIndex)
        ' User name text is copied verbatim, spaces included.
        If state.SendUserNameIndex >= 0 Then state.ValuesArray(state.SendUserNameIndex) = state.DataStrings(state.UserNameIndex)
        ' Credentials are copied verbatim like any other text cell. They are not trimmed, so
        ' spaces around them in the file become part of the value.
        If state.SendPasswordIndex >= 0 Then state.ValuesArray(state.SendPasswordIndex) = state.DataStrings(state.PasswordIndex)
        ' These settings look numeric but are passed as the raw cell text. There is no conversion,
        ' no default and no error, and an empty cell is sent as "".
        If state.SendKeepAliveTimeIndex >= 0 Then state.ValuesArray(state.SendKeepAliveTimeIndex) = state.DataStrings(state.KeepAliveTimeIndex)
        ' The session expiry interval is passed on as text.
        If state.SendSessionExpiryIntervalIndex >= 0 Then state.ValuesArray(state.SendSessionExpiryIntervalIndex) = state.DataStrings(state.SessionExpiryIntervalIndex)
        ' Reconnect time is passed on as text.
        If state.SendReconnectTimeIndex >= 0 Then state.ValuesArray(state.SendReconnectTimeIndex) = state.DataStrings(state.ReconnectTimeIndex)
        ' The MQTT buffer timeout is passed on as text.
        If state.SendMQTTBufferTimeoutIndex >= 0 Then state.ValuesArray(state.SendMQTTBufferTimeoutIndex) = state.DataStrings(state.MQTTBufferTimeoutIndex)
        ' The maximum number of buffered messages is passed on as text, so "1,000" stays the
        ' string "1,000".
        If state.SendMQTTMaxBufferMessagesIndex >= 0 Then state.ValuesArray(state.SendMQTTMaxBufferMessagesIndex) = state.DataStrings(state.MQTTMaxBufferMessagesIndex)
        ' Retain messages is copied as text and does not go through the flag rule, so "1" and
        ' "True" are both passed on exactly as they appear in the file.
        If state.SendRetainMessagesIndex >= 0 Then state.ValuesArray(state.SendRetainMessagesIndex) = state.DataStrings(state.RetainMessagesIndex)

        ' ---------------- Kafka ----------------
        If state.SendKafka_BootstrapServersIndex >= 0 Then state.ValuesArray(state.SendKafka_BootstrapServersIndex) = state.DataStrings(state.Kafka_BootstrapServersIndex)
        ' Kafka text settings, credentials and PEM contents included, are copied verbatim.
        If state.SendKafka_SecurityProtocolIndex >= 0 Then state.ValuesArray(state.SendKafka_SecurityProtocolIndex) = state.DataStrings(state.Kafka_SecurityProtocolIndex)
        ' SASL mechanism text is copied verbatim.
        If state.SendKafka_SaslMechanismIndex >= 0 Then state.ValuesArray(state.SendKafka_SaslMechanismIndex) = state.DataStrings(state.Kafka_SaslMechanismIndex)
        ' Copied verbatim.
        If state.SendKafka_SaslUsernameIndex >= 0 Then state.ValuesArray(state.SendKafka_SaslUsernameIndex) = state.DataStrings(state.Kafka_SaslUsernameIndex)
        ' Copied verbatim.
        If state.SendKafka_SaslPasswordIndex >= 0 Then state.ValuesArray(state.SendKafka_SaslPasswordIndex) = state.DataStrings(state.Kafka_SaslPasswordIndex)
        ' A file location is copied as text. Nothing here checks that the file exists.
        If state.SendKafka_SslCaLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_SslCaLocationIndex) = state.DataStrings(state.Kafka_SslCaLocationIndex)
        ' PEM text spans several lines. It must be quoted in the file, and only the quoted parser
        ' path keeps line breaks that are present in DBString.
        If state.SendKafka_SslCaPemIndex >= 0 Then state.ValuesArray(state.SendKafka_SslCaPemIndex) = state.DataStrings(state.Kafka_SslCaPemIndex)
        ' A file location is copied as text.
        If state.SendKafka_SslCertificateLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_SslCertificateLocationIndex) = state.DataStrings(state.Kafka_SslCertificateLocationIndex)
        ' PEM text, with the same quoting need as the CA PEM above.
        If state.SendKafka_SslCertificatePemIndex >= 0 Then state.ValuesArray(state.SendKafka_SslCertificatePemIndex) = state.DataStrings(state.Kafka_SslCertificatePemIndex)
        ' A file location is copied as text.
        If state.SendKafka_SslKeyLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_SslKeyLocationIndex) = state.DataStrings(state.Kafka_SslKeyLocationIndex)
        ' Copied verbatim.
        If state.SendKafka_SslKeyPasswordIndex >= 0 Then state.ValuesArray(state.SendKafka_SslKeyPasswordIndex) = state.DataStrings(state.Kafka_SslKeyPasswordIndex)
        ' PEM text, with the same quoting need as the CA PEM above.
        If state.SendKafka_SslKeyPemIndex >= 0 Then state.ValuesArray(state.SendKafka_SslKeyPemIndex) = state.DataStrings(state.Kafka_SslKeyPemIndex)
        ' A file location is copied as text.
        If state.SendKafka_SslKeystoreLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_SslKeystoreLocationIndex) = state.DataStrings(state.Kafka_SslKeystoreLocationIndex)
        ' Copied verbatim.
        If state.SendKafka_SslKeystorePasswordIndex >= 0 Then state.ValuesArray(state.SendKafka_SslKeystorePasswordIndex) = state.DataStrings(state.Kafka_SslKeystorePasswordIndex)
        ' Acks is passed on as text, so values such as "all" or "-1" survive unchanged instead of
        ' being forced into a number.
        If state.SendKafka_AcksIndex >= 0 Then state.ValuesArray(state.SendKafka_AcksIndex) = state.DataStrings(state.Kafka_AcksIndex)

        If state.SendKafka_BatchNumMessagesIndex >= 0 Then
            ' From here the Kafka numeric fields differ from the driver fields above. A cell that
            ' fails conversion silently keeps the default, with no log entry and no row number in
            ' ErrorString.
            Dim locInt As Integer = 10000
            Try
                ' An empty Catch drops every exception type, format and overflow alike, so any
                ' unreadable cell yields 10000.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_BatchNumMessagesIndex))
            Catch
            End Try
            ' Assigned after the silent Try, so the slot holds either the parsed number or 10000,
            ' never a value left over from an earlier row.
            state.ValuesArray(state.SendKafka_BatchNumMessagesIndex) = locInt
        End If
        If state.SendKafka_BatchSizeIndex >= 0 Then
            ' Falls back to 1000000 under the same silent rule.
            Dim locInt As Integer = 1000000
            Try
                ' Example: "16384" gives 16384, while "16 KB" silently gives 1000000.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_BatchSizeIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_BatchSizeIndex) = locInt
        End If
        ' Client id text is copied verbatim.
        If state.SendKafka_ClientIdIndex >= 0 Then state.ValuesArray(state.SendKafka_ClientIdIndex) = state.DataStrings(state.Kafka_ClientIdIndex)
        ' Compression type text is copied verbatim, with no check against allowed names.
        If state.SendKafka_CompressionTypeIndex >= 0 Then state.ValuesArray(state.SendKafka_CompressionTypeIndex) = state.DataStrings(state.Kafka_CompressionTypeIndex)
        If state.SendKafka_LingerMsIndex >= 0 Then
            ' Read as a Double with the current culture only, without the '.' rule used for the
            ' rates. On a system whose decimal separator is a comma and whose group separator is
            ' '.', "0.5" reads as 5.
            Dim locDbl As Double = 5
            Try
                ' Under a culture such as en-US, "5" and "0.5" read as expected. The culture
                ' caveat above only applies where the decimal separator is a comma.
                locDbl = Convert.ToDouble(state.DataStrings(state.Kafka_LingerMsIndex))
            Catch
            End Try
            ' A Double is stored, unlike the Int32 Kafka fields around it.
            state.ValuesArray(state.SendKafka_LingerMsIndex) = locDbl
        End If
        If state.SendKafka_MaxInFlightIndex >= 0 Then
            ' Shares the 1000000 fallback with BatchSize and MessageMaxBytes, and is equally
            ' silent.
            Dim locInt As Integer = 1000000
            Try
                ' Example: "5" gives 5 in-flight requests, while "five" silently gives 1000000.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_MaxInFlightIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_MaxInFlightIndex) = locInt
        End If
        If state.SendKafka_MessageMaxBytesIndex >= 0 Then
            ' Values above 2147483647 overflow Int32 and silently fall back to 1000000, so a very
            ' large byte limit cannot be imported through this column.
            Dim locInt As Integer = 1000000
            Try
                ' The same silent rule applies as for BatchSize.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_MessageMaxBytesIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_MessageMaxBytesIndex) = locInt
        End If
        If state.SendKafka_MessageTimeoutMsIndex >= 0 Then
            ' The fallback is DriverInterfaceConfigResponseTimeoutMs, not a literal. Changing that
            ' member also changes what a bad cell imports as here, in the request and socket-setup
            ' timeouts below, and in the Snowflake request timeout.
            Dim locInt As Integer = DriverInterfaceConfigResponseTimeoutMs
            ' DriverInterfaceConfigResponseTimeoutMs is read at the moment this line runs, so each
            ' row picks up whatever value it has at that time.
            Try
                ' Example: "30000" gives 30000. A cell such as "30s" silently gives the configured
                ' response timeout.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_MessageTimeoutMsIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_MessageTimeoutMsIndex) = locInt
        End If
        If state.SendKafka_QueueBufferingMaxKbytesIndex >= 0 Then
            ' Falls back to 1048576 and is read as Int32 like the rest.
            Dim locInt As Integer = 1048576
            ' Example: "2048" gives 2048, while an empty cell silently gives 1048576.
            Try
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_QueueBufferingMaxKbytesIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_QueueBufferingMaxKbytesIndex) = locInt
        End If
        If state.SendKafka_QueueBufferingMaxMessagesIndex >= 0 Then
            ' Falls back to 100000 silently.
            Dim locInt As Integer = 100000
            ' Whole numbers only; "1e5" is not accepted by Convert.ToInt32 and silently gives
            ' 100000.
            Try
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_QueueBufferingMaxMessagesIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_QueueBufferingMaxMessagesIndex) = locInt
        End If
        If state.SendKafka_RequestTimeoutMsIndex >= 0 Then
            ' Shares DriverInterfaceConfigResponseTimeoutMs as its fallback with the message
            ' timeout above.
            Dim locInt As Integer = DriverInterfaceConfigResponseTimeoutMs
            Try
                ' A failure here adds nothing to ErrorString, so a bad request timeout is only
                ' visible in the imported value.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_RequestTimeoutMsIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_RequestTimeoutMsIndex) = locInt
        End If
        If state.SendKafka_SocketConnectionSetupTimeoutMsIndex >= 0 Then
            ' Same shared fallback as the other Kafka timeouts.
            Dim locInt As Integer = DriverInterfaceConfigResponseTimeoutMs
            Try
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_SocketConnectionSetupTimeoutMsIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_SocketConnectionSetupTimeoutMsIndex) = locInt
        End If
        If state.SendKafka_SocketKeepaliveEnableIndex >= 0 Then
            ' Socket keep-alive is a flag column. Unlike the silent numeric Kafka fields, an
            ' unrecognised value here simply becomes False.
            If state.DataStrings(state.Kafka_SocketKeepaliveEnableIndex) = "1" Or state.DataStrings(state.Kafka_SocketKeepaliveEnableIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendKafka_SocketKeepaliveEnableIndex) = True
            Else
                state.ValuesArray(state.SendKafka_SocketKeepaliveEnableIndex) = False
            End If
        End If
        If state.SendKafka_SocketTimeoutMsIndex >= 0 Then
            ' Socket timeout falls back to 60000 silently, and so does the transaction timeout
            ' below.
            Dim locInt As Integer = 60000
            ' Example: "45000" gives 45000, while "45 s" silently gives 60000.
            Try
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_SocketTimeoutMsIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_SocketTimeoutMsIndex) = locInt
        End If
        If state.SendKafka_TransactionTimeoutMsIndex >= 0 Then
            ' The transaction timeout falls back to 60000 without any log entry.
            Dim locInt As Integer = 60000
            Try
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_TransactionTimeoutMsIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_TransactionTimeoutMsIndex) = locInt
        End If

        ' ---------------- Kafka Failover ----------------
        If state.SendKafka_Failover_BootstrapServersIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_BootstrapServersIndex) = state.DataStrings(state.Kafka_Failover_BootstrapServersIndex)
        ' The failover Kafka settings follow the same verbatim rule as the primary ones.
        If state.SendKafka_Failover_SecurityProtocolIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SecurityProtocolIndex) = state.DataStrings(state.Kafka_Failover_SecurityProtocolIndex)
        ' Copied verbatim for the failover cluster.
        If state.SendKafka_Failover_SaslMechanismIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SaslMechanismIndex) = state.DataStrings(state.Kafka_Failover_SaslMechanismIndex)
        ' Copied verbatim.
        If state.SendKafka_Failover_SaslUsernameIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SaslUsernameIndex) = state.DataStrings(state.Kafka_Failover_SaslUsernameIndex)
        ' Copied verbatim.
        If state.SendKafka_Failover_SaslPasswordIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SaslPasswordIndex) = state.DataStrings(state.Kafka_Failover_SaslPasswordIndex)
        ' A file location is copied as text, with no existence check.
        If state.SendKafka_Failover_SslCaLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslCaLocationIndex) = state.DataStrings(state.Kafka_Failover_SslCaLocationIndex)
        ' PEM text must be quoted in the file to keep its line breaks.
        If state.SendKafka_Failover_SslCaPemIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslCaPemIndex) = state.DataStrings(state.Kafka_Failover_SslCaPemIndex)
        ' A file location is copied as text.
        If state.SendKafka_Failover_SslCertificateLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslCertificateLocationIndex) = state.DataStrings(state.Kafka_Failover_SslCertificateLocationIndex)
        ' PEM text, with the same quoting need.
        If state.SendKafka_Failover_SslCertificatePemIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslCertificatePemIndex) = state.DataStrings(state.Kafka_Failover_SslCertificatePemIndex)
        ' A file location is copied as text.
        If state.SendKafka_Failover_SslKeyLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslKeyLocationIndex) = state.DataStrings(state.Kafka_Failover_SslKeyLocationIndex)
        ' Copied verbatim.
        If state.SendKafka_Failover_SslKeyPasswordIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslKeyPasswordIndex) = state.DataStrings(state.Kafka_Failover_SslKeyPasswordIndex)
        ' PEM text, with the same quoting need.
        If state.SendKafka_Failover_SslKeyPemIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslKeyPemIndex) = state.DataStrings(state.Kafka_Failover_SslKeyPemIndex)
        ' A file location is copied as text.
        If state.SendKafka_Failover_SslKeystoreLocationIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslKeystoreLocationIndex) = state.DataStrings(state.Kafka_Failover_SslKeystoreLocationIndex)
        ' Copied verbatim. This ends the failover connection settings.
        If state.SendKafka_Failover_SslKeystorePasswordIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SslKeystorePasswordIndex) = state.DataStrings(state.Kafka_Failover_SslKeystorePasswordIndex)
        If state.SendKafka_AutomaticallyCreateTopicsIndex >= 0 Then
            ' Automatic topic creation is a flag column, so "1" or "true" in any case enables it.
            If state.DataStrings(state.Kafka_AutomaticallyCreateTopicsIndex) = "1" Or state.DataStrings(state.Kafka_AutomaticallyCreateTopicsIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendKafka_AutomaticallyCreateTopicsIndex) = True
            Else
                state.ValuesArray(state.SendKafka_AutomaticallyCreateTopicsIndex) = False
            End If
        End If
        If state.SendKafka_ReplicationFactorIndex >= 0 Then
            ' The slot receives a Short, not an Integer. Any value above 32767 overflows and
            ' silently becomes -1, as does an empty cell.
            Dim locInt As Short = -1
            Try
                ' Convert.ToInt16 accepts -32768 to 32767, so "-5" is stored as -5. Only text and
                ' out-of-range values fall back to -1.
                locInt = Convert.ToInt16(state.DataStrings(state.Kafka_ReplicationFactorIndex))
            Catch
            End Try
            ' The slot receives a Short on both paths. A consumer that expects an Integer here
            ' sees a different boxed type than for the Int32 fields.
            state.ValuesArray(state.SendKafka_ReplicationFactorIndex) = locInt
        End If
        If state.SendKafka_NumberPartitionsIndex >= 0 Then
            ' -1 is also the fallback for partitions, and it is imported like any other value.
            Dim locInt As Integer = -1
            Try
                ' Example: "6" gives 6 partitions, while "six" silently gives -1.
                locInt = Convert.ToInt32(state.DataStrings(state.Kafka_NumberPartitionsIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendKafka_NumberPartitionsIndex) = locInt
        End If

        If state.SendKafka_EnableSchemaRegistryIndex >= 0 Then
            ' The schema registry switch is a flag column.
            If state.DataStrings(state.Kafka_EnableSchemaRegistryIndex) = "1" Or state.DataStrings(state.Kafka_EnableSchemaRegistryIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendKafka_EnableSchemaRegistryIndex) = True
            Else
                state.ValuesArray(state.SendKafka_EnableSchemaRegistryIndex) = False
            End If
        End If
        ' The URL is copied verbatim, so a URL that contains the separator must be quoted in the
        ' file.
        If state.SendKafka_SchemaRegistryUrlIndex >= 0 Then state.ValuesArray(state.SendKafka_SchemaRegistryUrlIndex) = state.DataStrings(state.Kafka_SchemaRegistryUrlIndex)
        ' Copied verbatim.
        If state.SendKafka_SchemaRegistryUsernameIndex >= 0 Then state.ValuesArray(state.SendKafka_SchemaRegistryUsernameIndex) = state.DataStrings(state.Kafka_SchemaRegistryUsernameIndex)
        ' Copied verbatim.
        If state.SendKafka_SchemaRegistryApiKeyIndex >= 0 Then state.ValuesArray(state.SendKafka_SchemaRegistryApiKeyIndex) = state.DataStrings(state.Kafka_SchemaRegistryApiKeyIndex)

        ' Copied verbatim for the failover registry.
        If state.SendKafka_Failover_SchemaRegistryUrlIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SchemaRegistryUrlIndex) = state.DataStrings(state.Kafka_Failover_SchemaRegistryUrlIndex)
        ' Copied verbatim.
        If state.SendKafka_Failover_SchemaRegistryUsernameIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SchemaRegistryUsernameIndex) = state.DataStrings(state.Kafka_Failover_SchemaRegistryUsernameIndex)
        ' Copied verbatim.
        If state.SendKafka_Failover_SchemaRegistryApiKeyIndex >= 0 Then state.ValuesArray(state.SendKafka_Failover_SchemaRegistryApiKeyIndex) = state.DataStrings(state.Kafka_Failover_SchemaRegistryApiKeyIndex)

        ' ---------------- End Kafka ----------------

        If state.SendKafka_SchemaSubjectNameIndex >= 0 Then state.ValuesArray(state.SendKafka_SchemaSubjectNameIndex) = state.DataStrings(state.Kafka_SchemaSubjectNameIndex)
        ' Output format text is copied as written, with no check against any list of allowed
        ' formats.
        If state.SendOutputFormatIndex >= 0 Then state.ValuesArray(state.SendOutputFormatIndex) = state.DataStrings(state.OutputFormatIndex)
        ' Schema text that contains the row's separator must be quoted in the file. Only a quoted
        ' run keeps separators inside one field, and otherwise the extra fields fail the
        ' column-count check.
        If state.SendAvroSchemaIndex >= 0 Then state.ValuesArray(state.SendAvroSchemaIndex) = state.DataStrings(state.AvroSchemaIndex)
        ' Schema map text is copied verbatim, with the same quoting need.
        If state.SendAvroSchemaMapIndex >= 0 Then state.ValuesArray(state.SendAvroSchemaMapIndex) = state.DataStrings(state.AvroSchemaMapIndex)
        If state.SendBatchedMessagesIndex >= 0 Then
            ' Batched messages is a flag column.
            If state.DataStrings(state.BatchedMessagesIndex) = "1" Or state.DataStrings(state.BatchedMessagesIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendBatchedMessagesIndex) = True
            Else
                state.ValuesArray(state.SendBatchedMessagesIndex) = False
            End If
        End If
        If state.SendKafka_ForceAvroBinaryIndex >= 0 Then
            ' Force-Avro-binary is a flag column.
            If state.DataStrings(state.Kafka_ForceAvroBinaryIndex) = "1" Or state.DataStrings(state.Kafka_ForceAvroBinaryIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendKafka_ForceAvroBinaryIndex) = True
            Else
                state.ValuesArray(state.SendKafka_ForceAvroBinaryIndex) = False
            End If
        End If
        If state.SendMaxTagsPerPublishIndex >= 0 Then
            ' Falls back to 1000 silently, like the Kafka fields.
            Dim locInt As Integer = 1000
            Try
                ' Example: "500" gives 500, while an empty cell silently gives 1000.
                locInt = Convert.ToInt32(state.DataStrings(state.MaxTagsPerPublishIndex))
            Catch
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendMaxTagsPerPublishIndex) = locInt
        End If


        ' ---------------- Azure ----------------
        If state.SendAzure_TypeIndex >= 0 Then state.ValuesArray(state.SendAzure_TypeIndex) = state.DataStrings(state.Azure_TypeIndex)
        ' Schema type text is copied verbatim.
        If state.SendSchema_TypeIndex >= 0 Then state.ValuesArray(state.SendSchema_TypeIndex) = state.DataStrings(state.Schema_TypeIndex)
        ' Host text is copied verbatim.
        If state.SendAzureEventHubHostIndex >= 0 Then state.ValuesArray(state.SendAzureEventHubHostIndex) = state.DataStrings(state.AzureEventHubHostIndex)
        ' Copied verbatim.
        If state.SendAzureTenantIdIndex >= 0 Then state.ValuesArray(state.SendAzureTenantIdIndex) = state.DataStrings(state.AzureTenantIdIndex)
        ' Copied verbatim.
        If state.SendAzureClientIdIndex >= 0 Then state.ValuesArray(state.SendAzureClientIdIndex) = state.DataStrings(state.AzureClientIdIndex)
        ' Copied verbatim, like every credential column.
        If state.SendAzureClientSecretIndex >= 0 Then state.ValuesArray(state.SendAzureClientSecretIndex) = state.DataStrings(state.AzureClientSecretIndex)
        ' Copied verbatim.
        If state.SendAzureSchemaGroupIndex >= 0 Then state.ValuesArray(state.SendAzureSchemaGroupIndex) = state.DataStrings(state.AzureSchemaGroupIndex)
        ' GUID text is copied as written and is not parsed with Guid here.
        If state.SendAzureSchemaGUIDIndex >= 0 Then state.ValuesArray(state.SendAzureSchemaGUIDIndex) = state.DataStrings(state.AzureSchemaGUIDIndex)
        ' Copied verbatim.
        If state.SendAzureIoTDeviceIDIndex >= 0 Then state.ValuesArray(state.SendAzureIoTDeviceIDIndex) = state.DataStrings(state.AzureIoTDeviceIDIndex)
        ' A connection string containing the row's separator character must be quoted in the file.
        ' Otherwise it splits into extra fields and the column-count check rejects the whole row.
        If state.SendAzureIoTConnectionStringIndex >= 0 Then state.ValuesArray(state.SendAzureIoTConnectionStringIndex) = state.DataStrings(state.AzureIoTConnectionStringIndex)
        ' The URL is copied verbatim.
        If state.SendAzureIoTHubURLIndex >= 0 Then state.ValuesArray(state.SendAzureIoTHubURLIndex) = state.DataStrings(state.AzureIoTHubURLIndex)
        ' Partition key text is copied verbatim.
        If state.SendAzurePartitionKeyIndex >= 0 Then state.ValuesArray(state.SendAzurePartitionKeyIndex) = state.DataStrings(state.AzurePartitionKeyIndex)
        ' Transport text is copied verbatim.
        If state.SendAzureIoTTransportIndex >= 0 Then state.ValuesArray(state.SendAzureIoTTransportIndex) = state.DataStrings(state.AzureIoTTransportIndex)
        ' CreateCertificate is copied as text and is not converted by the flag rule.
        If state.SendCreateCertificateIndex >= 0 Then state.ValuesArray(state.SendCreateCertificateIndex) = state.DataStrings(state.CreateCertificateIndex)
        ' A path is copied as text, with no existence check.
        If state.SendCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendCertificateFilePathIndex) = state.DataStrings(state.CertificateFilePathIndex)
        ' A path is copied as text.
        If state.SendPrivateKeyFilePathIndex >= 0 Then state.ValuesArray(state.SendPrivateKeyFilePathIndex) = state.DataStrings(state.PrivateKeyFilePathIndex)
        ' A path is copied as text.
        If state.SendPFXCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendPFXCertificateFilePathIndex) = state.DataStrings(state.PFXCertificateFilePathIndex)
        ' Copied verbatim.
        If state.SendPFXCertificatePasswordIndex >= 0 Then state.ValuesArray(state.SendPFXCertificatePasswordIndex) = state.DataStrings(state.PFXCertificatePasswordIndex)

        ' ---------------- Azure Server ----------------
        If state.SendServerCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendServerCertificateFilePathIndex) = state.DataStrings(state.ServerCertificateFilePathIndex)
        ' A path is copied as text, with no existence check.
        If state.SendServerPFXCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendServerPFXCertificateFilePathIndex) = state.DataStrings(state.ServerPFXCertificateFilePathIndex)
        ' Copied verbatim.
        If state.SendServerPFXCertificatePasswordIndex >= 0 Then state.ValuesArray(state.SendServerPFXCertificatePasswordIndex) = state.DataStrings(state.ServerPFXCertificatePasswordIndex)

        ' ---------------- End Azure Server ----------------
        ' ---------------- End Azure ----------------

        ' ---------------- AWS ----------------
        If state.SendIoTEndPointIndex >= 0 Then state.ValuesArray(state.SendIoTEndPointIndex) = state.DataStrings(state.IoTEndPointIndex)
        If state.SendAWSBrokerPortIndex >= 0 Then
            ' Falls back to 8883, and the failure is logged and flagged.
            Dim localInt As Integer = 8883
            Try
                ' Example: "443" gives 443, while "tls" gives 8883 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.AWSBrokerPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " AWS Broker Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendAWSBrokerPortIndex) = localInt
        End If

        If state.SendMQTTPortIndex >= 0 Then
            ' Falls back to 1883, and the failure is logged and flagged.
            Dim localInt As Integer = 1883
            Try
                ' Example: "8883" gives 8883, while an empty cell gives 1883 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.MQTTPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " MQTT Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendMQTTPortIndex) = localInt
        End If

        ' These columns are copied as text and do not go through the "1"/"TRUE" flag rule, so
        ' whatever the cell holds ("1", "True", "yes") reaches the interface unchanged.
        If state.SendRTSEnableIndex >= 0 Then state.ValuesArray(state.SendRTSEnableIndex) = state.DataStrings(state.RTSEnableIndex)
        ' Copied verbatim as text.
        If state.SendDisableNagleIndex >= 0 Then state.ValuesArray(state.SendDisableNagleIndex) = state.DataStrings(state.DisableNagleIndex)
        ' Copied verbatim as text.
        If state.SendEnableSingleWriteIndex >= 0 Then state.ValuesArray(state.SendEnableSingleWriteIndex) = state.DataStrings(state.EnableSingleWriteIndex)
        ' Copied verbatim as text.
        If state.SendEnableMultipleWriteIndex >= 0 Then state.ValuesArray(state.SendEnableMultipleWriteIndex) = state.DataStrings(state.EnableMultipleWriteIndex)
        ' The timeout is passed on as raw text, not converted to a number here.
        If state.SendTimeoutIndex >= 0 Then state.ValuesArray(state.SendTimeoutIndex) = state.DataStrings(state.TimeoutIndex)
        ' Server text is copied verbatim.
        If state.SendOPCUAServerIndex >= 0 Then state.ValuesArray(state.SendOPCUAServerIndex) = state.DataStrings(state.OPCUAServerIndex)
        ' Endpoint text is copied verbatim.
        If state.SendOPCUAEndPointIndex >= 0 Then state.ValuesArray(state.SendOPCUAEndPointIndex) = state.DataStrings(state.OPCUAEndPointIndex)
        If state.SendOPCUAUseSecurityIndex >= 0 Then
            ' Use-security is a flag column, unlike the text-only switches just above it.
            If state.DataStrings(state.OPCUAUseSecurityIndex) = "1" Or state.DataStrings(state.OPCUAUseSecurityIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendOPCUAUseSecurityIndex) = True
            Else
                state.ValuesArray(state.SendOPCUAUseSecurityIndex) = False
            End If
        End If
        ' The override text is copied verbatim.
        If state.SendOPCUADomainNameSecurityOverrideIndex >= 0 Then state.ValuesArray(state.SendOPCUADomainNameSecurityOverrideIndex) = state.DataStrings(state.OPCUADomainNameSecurityOverrideIndex)
        If state.SendAllowInvalidCertificateIndex >= 0 Then
            ' Allow-invalid-certificate is a flag column, so only "1" or "true" in any case sets
            ' True.
            If state.DataStrings(state.AllowInvalidCertificateIndex) = "1" Or state.DataStrings(state.AllowInvalidCertificateIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendAllowInvalidCertificateIndex) = True
            Else
                state.ValuesArray(state.SendAllowInvalidCertificateIndex) = False
            End If
        End If
        If state.SendMTConnect_EnableIndex >= 0 Then
            ' The MTConnect enable switch is a flag column.
            If state.DataStrings(state.MTConnect_EnableIndex) = "1" Or state.DataStrings(state.MTConnect_EnableIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendMTConnect_EnableIndex) = True
            Else
                state.ValuesArray(state.SendMTConnect_EnableIndex) = False
            End If
        End If
        If state.SendMTConnect_AddTagsAutomaticallyIndex >= 0 Then
            ' A flag column, converted by the same rule.
            If state.DataStrings(state.MTConnect_AddTagsAutomaticallyIndex) = "1" Or state.DataStrings(state.MTConnect_AddTagsAutomaticallyIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendMTConnect_AddTagsAutomaticallyIndex) = True
            Else
                state.ValuesArray(state.SendMTConnect_AddTagsAutomaticallyIndex) = False
            End If
        End If
        ' The URL is copied verbatim.
        If state.SendMTConnect_LiveDataUrlIndex >= 0 Then state.ValuesArray(state.SendMTConnect_LiveDataUrlIndex) = state.DataStrings(state.MTConnect_LiveDataUrlIndex)
        If state.SendIntervalIndex >= 0 Then
            ' Same '.' rule as the online-check rate, falling back to 1.
            Dim localDouble As Double = 1
            Try
                ' As for the online-check rate, the type test and both conversions share one Try,
                ' so any failure keeps the fallback of 1.
                If state.DataStrings(state.IntervalIndex).GetType Is GetType(String) Then
                    If CType(state.DataStrings(state.IntervalIndex), String).Contains("."c) Then
                        Dim us_culture As New System.Globalization.CultureInfo("en-US", True)
                        ' Example: "0.25" reads as 0.25 under any system culture, because text
                        ' containing '.' takes this en-US path.
                        localDouble = Convert.ToDouble(state.DataStrings(state.IntervalIndex), us_culture)
                    Else
                        ' Example: "2" reads as 2 under any culture. A comma-decimal cell such as
                        ' "2,5" depends on the current culture.
                        localDouble = Convert.ToDouble(state.DataStrings(state.IntervalIndex))
                    End If
                Else
                    localDouble = Convert.ToDouble(state.DataStrings(state.IntervalIndex))
                End If
            Catch ex As Exception
                ' Logged and flagged like the online-check rate.
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Interval is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendIntervalIndex) = localDouble
        End If
        ' "> -1" is the same test as the ">= 0" used elsewhere.
        If state.SendDBProviderIndex > -1 Then state.ValuesArray(state.SendDBProviderIndex) = state.DataStrings(state.DBProviderIndex)
        ' Server name text is copied verbatim.
        If state.SendDBServerNameIndex > -1 Then state.ValuesArray(state.SendDBServerNameIndex) = state.DataStrings(state.DBServerNameIndex)
        ' The Use..., Enable... and Trust... database columns are also copied as raw text, not
        ' converted by the flag rule.
        If state.SendUseTagValueForDBServerNameIndex > -1 Then state.ValuesArray(state.SendUseTagValueForDBServerNameIndex) = state.DataStrings(state.UseTagValueForDBServerNameIndex)
        ' Tag-name text is copied verbatim.
        If state.SendTagForDBServerNameIndex > -1 Then state.ValuesArray(state.SendTagForDBServerNameIndex) = state.DataStrings(state.TagForDBServerNameIndex)
        ' Copied as raw text, not converted by the flag rule.
        If state.SendDBEnableSSLIndex > -1 Then state.ValuesArray(state.SendDBEnableSSLIndex) = state.DataStrings(state.DBEnableSSLIndex)
        ' Certificate text or path is copied verbatim.
        If state.SendDBSSLCertificateIndex > -1 Then state.ValuesArray(state.SendDBSSLCertificateIndex) = state.DataStrings(state.DBSSLCertificateIndex)
        ' Key text or path is copied verbatim.
        If state.SendDBSSLKeyIndex > -1 Then state.ValuesArray(state.SendDBSSLKeyIndex) = state.DataStrings(state.DBSSLKeyIndex)
        ' SSL mode text is copied verbatim.
        If state.SendMySQLSSLModeIndex > -1 Then state.ValuesArray(state.SendMySQLSSLModeIndex) = state.DataStrings(state.MySQLSSLModeIndex)
        If state.SendCassandraPortIndex > -1 Then state.ValuesArray(state.SendCassandraPortIndex) = Convert.ToInt32(state.DataStrings(state.CassandraPortIndex))
        If state.SendPostgreSQLPortIndex > -1 Then state.ValuesArray(state.SendPostgreSQLPortIndex) = Convert.ToInt32(state.DataStrings(state.PostgreSQLPortIndex))
        If state.SendSQLServerPortIndex > -1 Then state.ValuesArray(state.SendSQLServerPortIndex) = Convert.ToInt32(state.DataStrings(state.SQLServerPortIndex))
        If state.SendOraclePortIndex > -1 Then state.ValuesArray(state.SendOraclePortIndex) = Convert.ToInt32(state.DataStrings(state.OraclePortIndex))
        If state.SendmySQLPortIndex > -1 Then state.ValuesArray(state.SendmySQLPortIndex) = Convert.ToInt32(state.DataStrings(state.mySQLPortIndex))
        If state.SendMariaDBPortIndex > -1 Then state.ValuesArray(state.SendMariaDBPortIndex) = Convert.ToInt32(state.DataStrings(state.MariaDBPortIndex))
        ' The TNS-names switch is raw text, not a flag.
        If state.SendOracleUseTNSNamesFileIndex > -1 Then state.ValuesArray(state.SendOracleUseTNSNamesFileIndex) = state.DataStrings(state.OracleUseTNSNamesFileIndex)
        ' A folder path is copied as text, with no existence check.
        If state.SendOracleTNSNamesFolderIndex > -1 Then state.ValuesArray(state.SendOracleTNSNamesFolderIndex) = state.DataStrings(state.OracleTNSNamesFolderIndex)
        ' Database name text is copied verbatim.
        If state.SendDatabaseNameIndex > -1 Then state.ValuesArray(state.SendDatabaseNameIndex) = state.DataStrings(state.DatabaseNameIndex)
        ' Copied as raw text.
        If state.SendUseTagValueForDatabaseNameIndex > -1 Then state.ValuesArray(state.SendUseTagValueForDatabaseNameIndex) = state.DataStrings(state.UseTagValueForDatabaseNameIndex)
        ' Tag-name text is copied verbatim.
        If state.SendTagForDatabaseNameIndex > -1 Then state.ValuesArray(state.SendTagForDatabaseNameIndex) = state.DataStrings(state.TagForDatabaseNameIndex)
        ' Copied as raw text, so "1" and "True" reach the interface in the form the file used.
        If state.SendUseWinNTAuthenticationIndex > -1 Then state.ValuesArray(state.SendUseWinNTAuthenticationIndex) = state.DataStrings(state.UseWinNTAuthenticationIndex)
        ' Copied verbatim.
        If state.SendDBUserNameIndex > -1 Then state.ValuesArray(state.SendDBUserNameIndex) = state.DataStrings(state.DBUserNameIndex)
        ' Copied verbatim, spaces included.
        If state.SendDBPasswordIndex > -1 Then state.ValuesArray(state.SendDBPasswordIndex) = state.DataStrings(state.DBPasswordIndex)
        ' Copied as raw text.
        If state.SendTrustServerCertificateIndex > -1 Then state.ValuesArray(state.SendTrustServerCertificateIndex) = state.DataStrings(state.TrustServerCertificateIndex)
        ' The connect timeout is stored as text, while the reconnect time and timeout below are
        ' converted to Int32.
        If state.SendDBConnectTimeoutIndex > -1 Then state.ValuesArray(state.SendDBConnectTimeoutIndex) = state.DataStrings(state.DBConnectTimeoutIndex)
        If state.SendDBReconnectTimeIndex > -1 Then
            ' Unlike the port columns just above, a bad reconnect-time cell silently becomes 60,
            ' with no log entry and no row flag.
            Try
                ' The conversion and the assignment share one Try. If the conversion fails the
                ' slot is not written inside the Try, and the Catch writes the fallback.
                state.ValuesArray(state.SendDBReconnectTimeIndex) = Convert.ToInt32(state.DataStrings(state.DBReconnectTimeIndex))
            Catch
                ' The fallback is written directly into the slot, with no log entry and no
                ' ErrorString entry.
                state.ValuesArray(state.SendDBReconnectTimeIndex) = 60
            End Try
        End If
        If state.SendDBTimeoutIndex > -1 Then
            Try
                ' Same silent rule, falling back to 30.
                state.ValuesArray(state.SendDBTimeoutIndex) = Convert.ToInt32(state.DataStrings(state.DBTimeoutIndex))
            Catch
                ' Example: "45" gives 45, while "45s" silently gives 30.
                state.ValuesArray(state.SendDBTimeoutIndex) = 30
            End Try
        End If
        ' Copied as raw text.
        If state.SendDisableWritingNullValuesIndex > -1 Then state.ValuesArray(state.SendDisableWritingNullValuesIndex) = state.DataStrings(state.DisableWritingNullValuesIndex)
        ' Copied as raw text.
        If state.SendAllowWritesIndex > -1 Then state.ValuesArray(state.SendAllowWritesIndex) = state.DataStrings(state.AllowWritesIndex)

        ' MQTTProtcolVersionIndex
        If state.SendMQTTProtcolVersionIndex >= 0 Then state.ValuesArray(state.SendMQTTProtcolVersionIndex) = state.DataStrings(state.MQTTProtcolVersionIndex)

        ' ClientIDIndex
        If state.SendClientIDIndex >= 0 Then state.ValuesArray(state.SendClientIDIndex) = state.DataStrings(state.ClientIDIndex)

        ' OPCUADisableEndpointValidationIndex
        If state.SendOPCUADisableEndpointValidationIndex >= 0 Then
            ' A flag column, converted by the "1"/TRUE rule.
            If state.DataStrings(state.OPCUADisableEndpointValidationIndex) = "1" Or state.DataStrings(state.OPCUADisableEndpointValidationIndex).ToUpper = "TRUE" Then
                ' Example: "TRUE" sets True, while "Y" sets False.
                state.ValuesArray(state.SendOPCUADisableEndpointValidationIndex) = True
            Else
                state.ValuesArray(state.SendOPCUADisableEndpointValidationIndex) = False
            End If
        End If

        ' OPCUAUseUsernameIndex
        If state.SendOPCUAUseUsernameIndex >= 0 Then
            ' A flag column, converted by the same rule.
            If state.DataStrings(state.OPCUAUseUsernameIndex) = "1" Or state.DataStrings(state.OPCUAUseUsernameIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendOPCUAUseUsernameIndex) = True
            Else
                state.ValuesArray(state.SendOPCUAUseUsernameIndex) = False
            End If
        End If

        ' OPCUAAuthenticationTypeIndex
        If state.SendOPCUAAuthenticationTypeIndex >= 0 Then state.ValuesArray(state.SendOPCUAAuthenticationTypeIndex) = state.DataStrings(state.OPCUAAuthenticationTypeIndex)

        ' OPCUAUsernameIndex
        If state.SendOPCUAUsernameIndex >= 0 Then state.ValuesArray(state.SendOPCUAUsernameIndex) = state.DataStrings(state.OPCUAUsernameIndex)

        ' OPCUAPasswordIndex
        If state.SendOPCUAPasswordIndex >= 0 Then state.ValuesArray(state.SendOPCUAPasswordIndex) = state.DataStrings(state.OPCUAPasswordIndex)

        ' OPCUAPFXCertificateFilePathIndex
        If state.SendOPCUAPFXCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendOPCUAPFXCertificateFilePathIndex) = state.DataStrings(state.OPCUAPFXCertificateFilePathIndex)

        ' OPCUAPFXCertificatePasswordIndex
        If state.SendOPCUAPFXCertificatePasswordIndex >= 0 Then state.ValuesArray(state.SendOPCUAPFXCertificatePasswordIndex) = state.DataStrings(state.OPCUAPFXCertificatePasswordIndex)

        ' OPCUAWatchdogTimeoutIndex
        If state.SendOPCUAWatchdogTimeoutIndex >= 0 Then state.ValuesArray(state.SendOPCUAWatchdogTimeoutIndex) = state.DataStrings(state.OPCUAWatchdogTimeoutIndex)

        ' OPCUASessionTimeoutIndex
        If state.SendOPCUASessionTimeoutIndex >= 0 Then state.ValuesArray(state.SendOPCUASessionTimeoutIndex) = state.DataStrings(state.OPCUASessionTimeoutIndex)

        ' OPCUAOperationTimeoutIndex
        If state.SendOPCUAOperationTimeoutIndex >= 0 Then state.ValuesArray(state.SendOPCUAOperationTimeoutIndex) = state.DataStrings(state.OPCUAOperationTimeoutIndex)

        ' OPCUAPublishTimeoutIndex
        If state.SendOPCUAPublishTimeoutIndex >= 0 Then state.ValuesArray(state.SendOPCUAPublishTimeoutIndex) = state.DataStrings(state.OPCUAPublishTimeoutIndex)

        ' OPCUASecureChannelTimeoutIndex
        If state.SendOPCUASecureChannelTimeoutIndex >= 0 Then state.ValuesArray(state.SendOPCUASecureChannelTimeoutIndex) = state.DataStrings(state.OPCUASecureChannelTimeoutIndex)

        ' OPCUAMaxKeepAliveTimeIndex
        If state.SendOPCUAMaxKeepAliveTimeIndex >= 0 Then state.ValuesArray(state.SendOPCUAMaxKeepAliveTimeIndex) = state.DataStrings(state.OPCUAMaxKeepAliveTimeIndex)

        ' OPCUALifetimeIndex
        If state.SendOPCUALifetimeIndex >= 0 Then state.ValuesArray(state.SendOPCUALifetimeIndex) = state.DataStrings(state.OPCUALifetimeIndex)

        ' OPCUAMaxNotificationsPerPublishIndex
        If state.SendOPCUAMaxNotificationsPerPublishIndex >= 0 Then state.ValuesArray(state.SendOPCUAMaxNotificationsPerPublishIndex) = state.DataStrings(state.OPCUAMaxNotificationsPerPublishIndex)

        ' OPCUAPriorityIndex
        If state.SendOPCUAPriorityIndex >= 0 Then state.ValuesArray(state.SendOPCUAPriorityIndex) = state.DataStrings(state.OPCUAPriorityIndex)

        ' OPCUAWatchdogCycleTimeIndex
        If state.SendOPCUAWatchdogCycleTimeIndex >= 0 Then state.ValuesArray(state.SendOPCUAWatchdogCycleTimeIndex) = state.DataStrings(state.OPCUAWatchdogCycleTimeIndex)

        ' OPCUAReconnectDelayIndex
        If state.SendOPCUAReconnectDelayIndex >= 0 Then state.ValuesArray(state.SendOPCUAReconnectDelayIndex) = state.DataStrings(state.OPCUAReconnectDelayIndex)

        ' OPCUAReconnectTimeoutIndex
        If state.SendOPCUAReconnectTimeoutIndex >= 0 Then state.ValuesArray(state.SendOPCUAReconnectTimeoutIndex) = state.DataStrings(state.OPCUAReconnectTimeoutIndex)

        ' OPCUADefaultNamespaceIndexIndex
        If state.SendOPCUADefaultNamespaceIndexIndex >= 0 Then state.ValuesArray(state.SendOPCUADefaultNamespaceIndexIndex) = state.DataStrings(state.OPCUADefaultNamespaceIndexIndex)

        ' ModbusTypeIndex
        If state.SendModbusTypeIndex >= 0 Then state.ValuesArray(state.SendModbusTypeIndex) = state.DataStrings(state.ModbusTypeIndex)

        ' ModbusSlaveDeviceAddressIndex
        If state.SendModbusSlaveDeviceAddressIndex >= 0 Then
            ' The address is a Byte. Anything outside 0 to 255, such as "256" or "-1", fails
            ' conversion and falls back to 1, with a log entry and a row flag.
            Dim localByte As Byte = 1
            ' Preset so that a failed conversion leaves 1 in the slot.
            Try
                ' Convert.ToByte(String) also accepts surrounding spaces and a leading '+', so "
                ' +17" reads as 17.
                localByte = Convert.ToByte(state.DataStrings(state.ModbusSlaveDeviceAddressIndex))
            Catch ex As Exception
                ' The failure is logged only when m_LogErrors is set, while the ErrorString entry
                ' below is always made.
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Modbus Slave Device Address is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Byte is stored on both paths, not an Integer.
            state.ValuesArray(state.SendModbusSlaveDeviceAddressIndex) = localByte
        End If

        ' ModbusDelayBetweenPacketsIndex
        If state.SendModbusDelayBetweenPacketsIndex >= 0 Then
            ' Preset so that a failed conversion leaves 0 in the slot.
            Dim localDouble As Double = 0
            Try
                ' Read with the current culture only. The '.' rule used for the online-check rate
                ' does not apply here or in the other plain Double fields below. Falls back to 0.
                localDouble = Convert.ToDouble(state.DataStrings(state.ModbusDelayBetweenPacketsIndex))
            Catch ex As Exception
                ' Logged and flagged like the Int32 columns.
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Modbus Delay Between Packets is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendModbusDelayBetweenPacketsIndex) = localDouble
        End If

        ' WriteLatestValueOnlyIndex
        If state.SendWriteLatestValueOnlyIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.WriteLatestValueOnlyIndex) = "1" Or state.DataStrings(state.WriteLatestValueOnlyIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendWriteLatestValueOnlyIndex) = True
            Else
                state.ValuesArray(state.SendWriteLatestValueOnlyIndex) = False
            End If
        End If

        ' SingleWriteIndex
        If state.SendSingleWriteIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.SingleWriteIndex) = "1" Or state.DataStrings(state.SingleWriteIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSingleWriteIndex) = True
            Else
                state.ValuesArray(state.SendSingleWriteIndex) = False
            End If
        End If

        ' ReadAfterWriteIndex
        If state.SendReadAfterWriteIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.ReadAfterWriteIndex) = "1" Or state.DataStrings(state.ReadAfterWriteIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendReadAfterWriteIndex) = True
            Else
                state.ValuesArray(state.SendReadAfterWriteIndex) = False
            End If
        End If

        ' Publish_SpB_Group_ID_FilterIndex
        If state.SendPublish_SpB_Group_ID_FilterIndex >= 0 Then state.ValuesArray(state.SendPublish_SpB_Group_ID_FilterIndex) = state.DataStrings(state.Publish_SpB_Group_ID_FilterIndex)

        ' Publish_SpB_Edge_Node_ID_FilterIndex
        If state.SendPublish_SpB_Edge_Node_ID_FilterIndex >= 0 Then state.ValuesArray(state.SendPublish_SpB_Edge_Node_ID_FilterIndex) = state.DataStrings(state.Publish_SpB_Edge_Node_ID_FilterIndex)

        ' Publish_SpB_Device_ID_FilterIndex
        If state.SendPublish_SpB_Device_ID_FilterIndex >= 0 Then state.ValuesArray(state.SendPublish_SpB_Device_ID_FilterIndex) = state.DataStrings(state.Publish_SpB_Device_ID_FilterIndex)

        ' Publish_Selected_TagsIndex
        If state.SendPublish_Selected_TagsIndex >= 0 Then
            ' A flag column. Its value is independent of the Tags_To_Publish list parsed below,
            ' which is stored whether this flag is True or False.
            If state.DataStrings(state.Publish_Selected_TagsIndex) = "1" Or state.DataStrings(state.Publish_Selected_TagsIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Selected_TagsIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Selected_TagsIndex) = False
            End If
        End If

        ' Tags_To_PublishIndex
        If state.SendTags_To_PublishIndex >= 0 Then

            ' The cell is a ';' separated list of entries, each written as tag or tag|rule.
            Dim rawTagsStr As String = state.DataStrings(state.Tags_To_PublishIndex)
            ' An explicit empty array rather than Nothing, so consumers of this slot always
            ' receive a String array.
            Dim tagNamesArr() As String = Array.Empty(Of String)
            ' Preset to an empty array, so an empty cell or an exception caught below leaves an
            ' empty list instead of any earlier value.
            state.ValuesArray(state.SendTags_To_PublishIndex) = tagNamesArr

            Try

                ' Only a truly empty cell skips parsing. A cell of spaces is parsed and still ends
                ' up as an empty array, because every entry trims to "".
                If rawTagsStr <> "" Then

                    ' CR and LF are removed, not turned into separators, so entries on separate
                    ' lines still need ';' between them. A, then a line break, then B becomes the
                    ' single tag AB.
                    rawTagsStr = rawTagsStr.Replace(Chr(13), "")
                    ' Both CR and LF are stripped, so files with Windows or Unix line endings give
                    ' the same list.
                    rawTagsStr = rawTagsStr.Replace(Chr(10), "")

                    ' Empty entries are removed before trimming, so a; ;b keeps the " " entry. It
                    ' trims to "" and is dropped at the tag-name check below.
                    Dim lineArr() As String = rawTagsStr.Split(";"c, StringSplitOptions.RemoveEmptyEntries)
                    ' Trimming here removes spaces around whole entries. Names and rules are
                    ' trimmed again after the pipe split below, because the split itself can
                    ' expose spaces around the pipe.
                    For lineIndex As Integer = 0 To lineArr.Length - 1
                        lineArr(lineIndex) = lineArr(lineIndex).Trim()
                    Next

                    ' Collects names and rules alternately. Its ToArray result replaces the empty
                    ' preset in the slot.
                    Dim tmp2Cols As New List(Of String)
                    ' Entries are processed in file order, so the pairs in the result keep the
                    ' order of the cell.
                    For Each line As String In lineArr
                        ' Splits at the first pipe only. Everything after it, further pipes
                        ' included, is the rule.
                        Dim pair = line.Split("|"c, 2)
                        ' Example: " T9 " as the part before the pipe gives T9.
                        Dim tagName = pair(0).Trim()
                        ' An empty rule is the starting point, replaced below when a rule or the
                        ' name-as-rule default applies.
                        Dim tagRule As String = ""
                        ' The length is 2 only when the entry contains a pipe. "T1" alone gives a
                        ' one-element array and keeps the empty rule.
                        If pair.Length = 2 Then
                            ' Example: "T1 | a | b " gives tag T1 and rule a|b.
                            tagRule = String.Join("|", pair(1).Split("|"c).Select(Function(p) p.Trim())) ' Trim both pipes and parts
                            ' A rule made only of pipes and spaces, such as " | ", counts as no
                            ' rule.
                            If tagRule.Replace("|", "") = "" Then tagRule = ""
                        End If
                        ' An entry without a rule uses its own name as the rule, unless
                        ' ClassPublishTagRules.IsRule says the name itself is a rule, in which
                        ' case the rule stays "".
                        If tagRule = "" AndAlso Not ClassPublishTagRules.IsRule(tagName) Then tagRule = tagName
                        ' Entries with an empty tag name, such as |x, are dropped together with
                        ' their rule, which keeps names and rules paired.
                        If tagName <> "" Then
                            ' The result is a flat array of pairs, name then rule, so its length
                            ' is always even. T1;T2|x gives {"T1", "T1", "T2", "x"} when
                            ' IsRule("T1") is False.
                            tmp2Cols.Add(tagName)
                            ' Added directly after its name, so every even position holds a name
                            ' and the odd position after it holds that name's rule.
                            tmp2Cols.Add(tagRule)
                        End If
                    Next
                    ' Replaces the empty preset only after every entry has been processed.
                    state.ValuesArray(state.SendTags_To_PublishIndex) = tmp2Cols.ToArray()
                End If
            Catch

            End Try
        End If

        ' Publish_Payload_NameIndex
        If state.SendPublish_Payload_NameIndex >= 0 Then state.ValuesArray(state.SendPublish_Payload_NameIndex) = state.DataStrings(state.Publish_Payload_NameIndex)

        ' Publish_Include_Payload_TimestampIndex
        If state.SendPublish_Include_Payload_TimestampIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Include_Payload_TimestampIndex) = "1" Or state.DataStrings(state.Publish_Include_Payload_TimestampIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Include_Payload_TimestampIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Include_Payload_TimestampIndex) = False
            End If
        End If

        ' Publish_Include_Payload_Timestamp_In_Each_ValueIndex
        If state.SendPublish_Include_Payload_Timestamp_In_Each_ValueIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Include_Payload_Timestamp_In_Each_ValueIndex) = "1" Or state.DataStrings(state.Publish_Include_Payload_Timestamp_In_Each_ValueIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Include_Payload_Timestamp_In_Each_ValueIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Include_Payload_Timestamp_In_Each_ValueIndex) = False
            End If
        End If

        ' Publish_Payload_Timestamp_IdIndex
        If state.SendPublish_Payload_Timestamp_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Payload_Timestamp_IdIndex) = state.DataStrings(state.Publish_Payload_Timestamp_IdIndex)

        ' Publish_Payload_Timestamp_TypeIndex
        If state.SendPublish_Payload_Timestamp_TypeIndex >= 0 Then state.ValuesArray(state.SendPublish_Payload_Timestamp_TypeIndex) = state.DataStrings(state.Publish_Payload_Timestamp_TypeIndex)

        ' Publish_Payload_Timestamp_FormatIndex
        If state.SendPublish_Payload_Timestamp_FormatIndex >= 0 Then state.ValuesArray(state.SendPublish_Payload_Timestamp_FormatIndex) = state.DataStrings(state.Publish_Payload_Timestamp_FormatIndex)

        ' Publish_Include_Payload_IdIndex
        If state.SendPublish_Include_Payload_IdIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Include_Payload_IdIndex) = "1" Or state.DataStrings(state.Publish_Include_Payload_IdIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Include_Payload_IdIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Include_Payload_IdIndex) = False
            End If
        End If

        ' Publish_Payload_Id_NameIndex
        If state.SendPublish_Payload_Id_NameIndex >= 0 Then state.ValuesArray(state.SendPublish_Payload_Id_NameIndex) = state.DataStrings(state.Publish_Payload_Id_NameIndex)

        ' Publish_Payload_IdIndex
        If state.SendPublish_Payload_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Payload_IdIndex) = state.DataStrings(state.Publish_Payload_IdIndex)

        ' Publish_Values_IdIndex
        If state.SendPublish_Values_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Values_IdIndex) = state.DataStrings(state.Publish_Values_IdIndex)

        ' Publish_Tag_IdIndex
        If state.SendPublish_Tag_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Tag_IdIndex) = state.DataStrings(state.Publish_Tag_IdIndex)

        ' Publish_Value_IdIndex
        If state.SendPublish_Value_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Value_IdIndex) = state.DataStrings(state.Publish_Value_IdIndex)

        ' Publish_Include_QualityIndex
        If state.SendPublish_Include_QualityIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Include_QualityIndex) = "1" Or state.DataStrings(state.Publish_Include_QualityIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Include_QualityIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Include_QualityIndex) = False
            End If
        End If

        ' Publish_Quality_IdIndex
        If state.SendPublish_Quality_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Quality_IdIndex) = state.DataStrings(state.Publish_Quality_IdIndex)

        ' Publish_Include_TimestampIndex
        If state.SendPublish_Include_TimestampIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Include_TimestampIndex) = "1" Or state.DataStrings(state.Publish_Include_TimestampIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Include_TimestampIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Include_TimestampIndex) = False
            End If
        End If

        ' Publish_Timestamp_IdIndex
        If state.SendPublish_Timestamp_IdIndex >= 0 Then state.ValuesArray(state.SendPublish_Timestamp_IdIndex) = state.DataStrings(state.Publish_Timestamp_IdIndex)

        ' Publish_Timestamp_TypeIndex
        If state.SendPublish_Timestamp_TypeIndex >= 0 Then state.ValuesArray(state.SendPublish_Timestamp_TypeIndex) = state.DataStrings(state.Publish_Timestamp_TypeIndex)

        ' Publish_Timestamp_FormatIndex
        If state.SendPublish_Timestamp_FormatIndex >= 0 Then state.ValuesArray(state.SendPublish_Timestamp_FormatIndex) = state.DataStrings(state.Publish_Timestamp_FormatIndex)

        ' Publish_IntervalIndex
        If state.SendPublish_IntervalIndex >= 0 Then
            ' Falls back to 10 and is read with the current culture only.
            Dim localDouble As Double = 10
            ' Preset so that a failed conversion leaves 10 in the slot.
            Try
                ' Example: "30" gives 30.0, while "30s" gives 10 and flags the row.
                localDouble = Convert.ToDouble(state.DataStrings(state.Publish_IntervalIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Publish Interval is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendPublish_IntervalIndex) = localDouble
        End If

        ' Publish_On_StartupIndex
        If state.SendPublish_On_StartupIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_On_StartupIndex) = "1" Or state.DataStrings(state.Publish_On_StartupIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_On_StartupIndex) = True
            Else
                state.ValuesArray(state.SendPublish_On_StartupIndex) = False
            End If
        End If

        ' Publish_Latest_Value_OnlyIndex
        If state.SendPublish_Latest_Value_OnlyIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Latest_Value_OnlyIndex) = "1" Or state.DataStrings(state.Publish_Latest_Value_OnlyIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Latest_Value_OnlyIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Latest_Value_OnlyIndex) = False
            End If
        End If

        ' Publish_Boolean_As_NumberIndex
        If state.SendPublish_Boolean_As_NumberIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Boolean_As_NumberIndex) = "1" Or state.DataStrings(state.Publish_Boolean_As_NumberIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Boolean_As_NumberIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Boolean_As_NumberIndex) = False
            End If
        End If

        ' Override_Value_When_BadIndex
        If state.SendOverride_Value_When_BadIndex >= 0 AndAlso Not state.newOverride_Value_When_Bad_TypeFound Then
            If state.DataStrings(state.Override_Value_When_BadIndex) = "1" Or state.DataStrings(state.Override_Value_When_BadIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendOverride_Value_When_Bad_TypeIndex) = "Set To Value"
            Else
                state.ValuesArray(state.SendOverride_Value_When_BadIndex) = "Set To Value"
            End If
        End If

        ' Override_Value_When_Bad_TypeIndex
        If state.SendOverride_Value_When_Bad_TypeIndex >= 0 AndAlso state.newOverride_Value_When_Bad_TypeFound Then state.ValuesArray(state.SendOverride_Value_When_Bad_TypeIndex) = state.DataStrings(state.Override_Value_When_Bad_TypeIndex)

        ' Value_When_BadIndex
        If state.SendValue_When_BadIndex >= 0 Then
            ' Falls back to 0 on a bad cell, and the failure is logged and flagged.
            Dim localDouble As Double = 0
            Try
                ' Negative and fractional values are accepted as read by the current culture, so
                ' "-1" gives -1.0.
                localDouble = Convert.ToDouble(state.DataStrings(state.Value_When_BadIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Value When Bad is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendValue_When_BadIndex) = localDouble
        End If

        ' Override_Value_Hold_TimeIndex
        If state.SendOverride_Value_Hold_TimeIndex >= 0 Then
            ' Hold time falls back to 60.
            Dim localDouble As Double = 60
            Try
                ' Example: "120" gives 120.0, while an empty cell gives 60 and flags the row.
                localDouble = Convert.ToDouble(state.DataStrings(state.Override_Value_Hold_TimeIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Override Value Hold Time is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendOverride_Value_Hold_TimeIndex) = localDouble
        End If

        ' Publish_All_Tags_As_One_TopicIndex
        If state.SendPublish_All_Tags_As_One_TopicIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_All_Tags_As_One_TopicIndex) = "1" Or state.DataStrings(state.Publish_All_Tags_As_One_TopicIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_All_Tags_As_One_TopicIndex) = True
            Else
                state.ValuesArray(state.SendPublish_All_Tags_As_One_TopicIndex) = False
            End If
        End If

        ' Publish_Topic_IDIndex
        If state.SendPublish_Topic_IDIndex >= 0 Then state.ValuesArray(state.SendPublish_Topic_IDIndex) = state.DataStrings(state.Publish_Topic_IDIndex)

        ' Publish_Include_Topic_IdIndex
        If state.SendPublish_Include_Topic_IdIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Publish_Include_Topic_IdIndex) = "1" Or state.DataStrings(state.Publish_Include_Topic_IdIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendPublish_Include_Topic_IdIndex) = True
            Else
                state.ValuesArray(state.SendPublish_Include_Topic_IdIndex) = False
            End If
        End If

        ' Include_All_Tags_Each_PublishIndex
        If state.SendInclude_All_Tags_Each_PublishIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Include_All_Tags_Each_PublishIndex) = "1" Or state.DataStrings(state.Include_All_Tags_Each_PublishIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendInclude_All_Tags_Each_PublishIndex) = True
            Else
                state.ValuesArray(state.SendInclude_All_Tags_Each_PublishIndex) = False
            End If
        End If

        ' Include_Tags_For_PeriodIndex
        If state.SendInclude_Tags_For_PeriodIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Include_Tags_For_PeriodIndex) = "1" Or state.DataStrings(state.Include_Tags_For_PeriodIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendInclude_Tags_For_PeriodIndex) = True
            Else
                state.ValuesArray(state.SendInclude_Tags_For_PeriodIndex) = False
            End If
        End If

        ' Include_Tags_TimeIndex
        If state.SendInclude_Tags_TimeIndex >= 0 Then
            ' Falls back to 0.
            Dim localDouble As Double = 0
            Try
                ' Example: "15" gives 15.0, while "x" gives 0 and flags the row.
                localDouble = Convert.ToDouble(state.DataStrings(state.Include_Tags_TimeIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Include Tags Time is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendInclude_Tags_TimeIndex) = localDouble
        End If

        ' Publish_TypeIndex
        If state.SendPublish_TypeIndex >= 0 Then state.ValuesArray(state.SendPublish_TypeIndex) = state.DataStrings(state.Publish_TypeIndex)

        ' Publish_Trigger_TagIndex
        If state.SendPublish_Trigger_TagIndex >= 0 Then state.ValuesArray(state.SendPublish_Trigger_TagIndex) = state.DataStrings(state.Publish_Trigger_TagIndex)

        ' Publish_Digital_Trigger_TypeIndex
        If state.SendPublish_Digital_Trigger_TypeIndex >= 0 Then state.ValuesArray(state.SendPublish_Digital_Trigger_TypeIndex) = state.DataStrings(state.Publish_Digital_Trigger_TypeIndex)

        ' Publish_Time_of_DayIndex
        If state.SendPublish_Time_of_DayIndex >= 0 Then
            ' Only the time part matters; the date is fixed at 1970-01-01.
            Dim localTimeOfDay As DateTime
            Try
                ' Format is H:M:S, with missing parts taken as zero, so 7:30 gives 07:30:00 and 7
                ' gives 07:00:00. Parts after the third are ignored.
                Dim tmpTimeStgs() As String = state.DataStrings(state.Publish_Time_of_DayIndex).Split(":")
                ' All three parts start at zero, so any part absent from the cell contributes
                ' nothing to the time.
                Dim tmpHr As Integer = 0
                Dim tmpMn As Integer = 0
                Dim tmpSe As Integer = 0
                ' An empty cell splits into a single empty part, and converting "" throws. That is
                ' how an empty cell ends at midnight.
                If tmpTimeStgs.GetLength(0) > 0 Then tmpHr = Convert.ToInt32(tmpTimeStgs(0))
                ' Each part is converted on its own, and surrounding spaces are allowed, so "7:
                ' 30" still gives 07:30:00.
                If tmpTimeStgs.GetLength(0) > 1 Then tmpMn = Convert.ToInt32(tmpTimeStgs(1))
                ' Negative parts such as "-1" convert here, but the DateTime constructor then
                ' rejects them, so the result is midnight.
                If tmpTimeStgs.GetLength(0) > 2 Then tmpSe = Convert.ToInt32(tmpTimeStgs(2))
                ' Out-of-range parts, such as hour 24 or minute 60, make the DateTime constructor
                ' throw and fall through to midnight.
                localTimeOfDay = New DateTime(1970, 1, 1, tmpHr, tmpMn, tmpSe)
            Catch
                ' Any failure, including an empty cell or "7:30 PM", imports as midnight with no
                ' log entry and no row flag.
                localTimeOfDay = New DateTime(1970, 1, 1, 0, 0, 0)
            End Try
            ' A DateTime is stored on both paths, never the cell text.
            state.ValuesArray(state.SendPublish_Time_of_DayIndex) = localTimeOfDay
        End If

        ' EnableStoreAndForwardIndex
        If state.SendEnableStoreAndForwardIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.EnableStoreAndForwardIndex) = "1" Or state.DataStrings(state.EnableStoreAndForwardIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendEnableStoreAndForwardIndex) = True
            Else
                state.ValuesArray(state.SendEnableStoreAndForwardIndex) = False
            End If
        End If

        ' LastInFirstOutIndex
        If state.SendLastInFirstOutIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.LastInFirstOutIndex) = "1" Or state.DataStrings(state.LastInFirstOutIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendLastInFirstOutIndex) = True
            Else
                state.ValuesArray(state.SendLastInFirstOutIndex) = False
            End If
        End If

        ' EnableFailoverIndex
        If state.SendEnableFailoverIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.EnableFailoverIndex) = "1" Or state.DataStrings(state.EnableFailoverIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendEnableFailoverIndex) = True
            Else
                state.ValuesArray(state.SendEnableFailoverIndex) = False
            End If
        End If

        ' Failover_IPAddressIndex
        If state.SendFailover_IPAddressIndex >= 0 Then state.ValuesArray(state.SendFailover_IPAddressIndex) = state.DataStrings(state.Failover_IPAddressIndex)

        ' Failover_TCPPortNumberIndex
        If state.SendFailover_TCPPortNumberIndex >= 0 Then
            ' The failover port and rack fields repeat the primary ones: same fallbacks, same log
            ' texts.
            Dim localInt As Integer = 502
            Try
                ' Example: "503" gives 503, while "port" gives 502 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_TCPPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " TCP Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_TCPPortNumberIndex) = localInt
        End If

        ' Failover_SerialPortNumberIndex
        If state.SendFailover_SerialPortNumberIndex >= 0 Then
            Dim localInt As Integer = 1
            Try
                ' Example: "COM4" fails and gives 1.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_SerialPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Serial Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_SerialPortNumberIndex) = localInt
        End If

        ' Failover_SerialPortNameIndex
        If state.SendFailover_SerialPortNameIndex >= 0 Then state.ValuesArray(state.SendFailover_SerialPortNameIndex) = state.DataStrings(state.Failover_SerialPortNameIndex)

        ' Failover_BaudRateIndex
        If state.SendFailover_BaudRateIndex >= 0 Then state.ValuesArray(state.SendFailover_BaudRateIndex) = "BaudRate_" & state.DataStrings(state.Failover_BaudRateIndex)

        ' Failover_DataBitsIndex
        If state.SendFailover_DataBitsIndex >= 0 Then state.ValuesArray(state.SendFailover_DataBitsIndex) = "DataBits_" & state.DataStrings(state.Failover_DataBitsIndex)

        ' Failover_ParityIndex
        If state.SendFailover_ParityIndex >= 0 Then state.ValuesArray(state.SendFailover_ParityIndex) = state.DataStrings(state.Failover_ParityIndex)

        ' Failover_StopBitsIndex
        If state.SendFailover_StopBitsIndex >= 0 Then state.ValuesArray(state.SendFailover_StopBitsIndex) = state.DataStrings(state.Failover_StopBitsIndex)

        ' Failover_BackplaneIndex
        If state.SendFailover_BackplaneIndex >= 0 Then
            Dim localInt As Integer = 1
            Try
                ' Whole numbers only, as for the primary backplane.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_BackplaneIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Backplane is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_BackplaneIndex) = localInt
        End If

        ' Failover_SlotIndex
        If state.SendFailover_SlotIndex >= 0 Then
            Dim localInt As Integer = 0
            Try
                ' Falls back to 0, as for the primary slot.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_SlotIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Slot is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_SlotIndex) = localInt
        End If

        ' Failover_SiemensRackIndex
        If state.SendFailover_SiemensRackIndex >= 0 Then
            Dim localInt As Integer = 0
            Try
                ' Falls back to 0.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_SiemensRackIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Siemens Rack is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_SiemensRackIndex) = localInt
        End If

        ' Failover_SiemensSlotIndex
        If state.SendFailover_SiemensSlotIndex >= 0 Then
            Dim localInt As Integer = 0
            Try
                ' Falls back to 0.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_SiemensSlotIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Siemens Slot is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_SiemensSlotIndex) = localInt
        End If

        ' Failover_AB_CSP_TCPPortNumberIndex
        If state.SendFailover_AB_CSP_TCPPortNumberIndex >= 0 Then
            Dim localInt As Integer = 2222
            Try
                ' Falls back to 2222.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_AB_CSP_TCPPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " AB CSP TCP Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_AB_CSP_TCPPortNumberIndex) = localInt
        End If

        ' Failover_AB_EIP_TCPPortNumberIndex
        If state.SendFailover_AB_EIP_TCPPortNumberIndex >= 0 Then
            Dim localInt As Integer = 44818
            Try
                ' Falls back to 44818.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_AB_EIP_TCPPortNumberIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " AB EIP TCP Port Number is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_AB_EIP_TCPPortNumberIndex) = localInt
        End If

        ' Failover_UserNameIndex
        If state.SendFailover_UserNameIndex >= 0 Then state.ValuesArray(state.SendFailover_UserNameIndex) = state.DataStrings(state.Failover_UserNameIndex)

        ' Failover_PasswordIndex
        If state.SendFailover_PasswordIndex >= 0 Then state.ValuesArray(state.SendFailover_PasswordIndex) = state.DataStrings(state.Failover_PasswordIndex)

        ' Failover_AzureEventHubHostIndex
        If state.SendFailover_AzureEventHubHostIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureEventHubHostIndex) = state.DataStrings(state.Failover_AzureEventHubHostIndex)

        ' Failover_AzureTenantIdIndex
        If state.SendFailover_AzureTenantIdIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureTenantIdIndex) = state.DataStrings(state.Failover_AzureTenantIdIndex)

        ' Failover_AzureClientIdIndex
        If state.SendFailover_AzureClientIdIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureClientIdIndex) = state.DataStrings(state.Failover_AzureClientIdIndex)

        ' Failover_AzureClientSecretIndex
        If state.SendFailover_AzureClientSecretIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureClientSecretIndex) = state.DataStrings(state.Failover_AzureClientSecretIndex)

        ' Failover_AzureSchemaGroupIndex
        If state.SendFailover_AzureSchemaGroupIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureSchemaGroupIndex) = state.DataStrings(state.Failover_AzureSchemaGroupIndex)

        ' Failover_AzureSchemaGUIDIndex
        If state.SendFailover_AzureSchemaGUIDIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureSchemaGUIDIndex) = state.DataStrings(state.Failover_AzureSchemaGUIDIndex)

        ' Failover_AzureIoTDeviceIDIndex
        If state.SendFailover_AzureIoTDeviceIDIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureIoTDeviceIDIndex) = state.DataStrings(state.Failover_AzureIoTDeviceIDIndex)

        ' Failover_AzureIoTConnectionStringIndex
        If state.SendFailover_AzureIoTConnectionStringIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureIoTConnectionStringIndex) = state.DataStrings(state.Failover_AzureIoTConnectionStringIndex)

        ' Failover_AzureIoTHubURLIndex
        If state.SendFailover_AzureIoTHubURLIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureIoTHubURLIndex) = state.DataStrings(state.Failover_AzureIoTHubURLIndex)

        ' Failover_AzurePartitionKeyIndex
        If state.SendFailover_AzurePartitionKeyIndex >= 0 Then state.ValuesArray(state.SendFailover_AzurePartitionKeyIndex) = state.DataStrings(state.Failover_AzurePartitionKeyIndex)

        ' Failover_AzureIoTTransportIndex
        If state.SendFailover_AzureIoTTransportIndex >= 0 Then state.ValuesArray(state.SendFailover_AzureIoTTransportIndex) = state.DataStrings(state.Failover_AzureIoTTransportIndex)

        ' Failover_CreateCertificateIndex
        If state.SendFailover_CreateCertificateIndex >= 0 Then state.ValuesArray(state.SendFailover_CreateCertificateIndex) = state.DataStrings(state.Failover_CreateCertificateIndex)

        ' Failover_CertificateFilePathIndex
        If state.SendFailover_CertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendFailover_CertificateFilePathIndex) = state.DataStrings(state.Failover_CertificateFilePathIndex)

        ' Failover_PrivateKeyFilePathIndex
        If state.SendFailover_PrivateKeyFilePathIndex >= 0 Then state.ValuesArray(state.SendFailover_PrivateKeyFilePathIndex) = state.DataStrings(state.Failover_PrivateKeyFilePathIndex)

        ' Failover_PFXCertificateFilePathIndex
        If state.SendFailover_PFXCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendFailover_PFXCertificateFilePathIndex) = state.DataStrings(state.Failover_PFXCertificateFilePathIndex)

        ' Failover_PFXCertificatePasswordIndex
        If state.SendFailover_PFXCertificatePasswordIndex >= 0 Then state.ValuesArray(state.SendFailover_PFXCertificatePasswordIndex) = state.DataStrings(state.Failover_PFXCertificatePasswordIndex)

        ' Failover_ServerCertificateFilePathIndex
        If state.SendFailover_ServerCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendFailover_ServerCertificateFilePathIndex) = state.DataStrings(state.Failover_ServerCertificateFilePathIndex)

        ' Failover_ServerPFXCertificateFilePathIndex
        If state.SendFailover_ServerPFXCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendFailover_ServerPFXCertificateFilePathIndex) = state.DataStrings(state.Failover_ServerPFXCertificateFilePathIndex)

        ' Failover_ServerPFXCertificatePasswordIndex
        If state.SendFailover_ServerPFXCertificatePasswordIndex >= 0 Then state.ValuesArray(state.SendFailover_ServerPFXCertificatePasswordIndex) = state.DataStrings(state.Failover_ServerPFXCertificatePasswordIndex)

        ' Failover_IoTEndPointIndex
        If state.SendFailover_IoTEndPointIndex >= 0 Then state.ValuesArray(state.SendFailover_IoTEndPointIndex) = state.DataStrings(state.Failover_IoTEndPointIndex)

        ' Failover_AWSBrokerPortIndex
        If state.SendFailover_AWSBrokerPortIndex >= 0 Then
            Dim localInt As Integer = 8883
            Try
                ' Falls back to 8883, and the failure is logged and flagged.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_AWSBrokerPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " AWS Broker Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_AWSBrokerPortIndex) = localInt
        End If

        ' Failover_MQTTPortIndex
        If state.SendFailover_MQTTPortIndex >= 0 Then
            Dim localInt As Integer = 1883
            Try
                ' Falls back to 1883, and the failure is logged and flagged.
                localInt = Convert.ToInt32(state.DataStrings(state.Failover_MQTTPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " MQTT Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendFailover_MQTTPortIndex) = localInt
        End If

        ' Failover_RTSEnableIndex
        If state.SendFailover_RTSEnableIndex >= 0 Then state.ValuesArray(state.SendFailover_RTSEnableIndex) = state.DataStrings(state.Failover_RTSEnableIndex)

        ' Failover_OPCUAServerIndex
        If state.SendFailover_OPCUAServerIndex >= 0 Then state.ValuesArray(state.SendFailover_OPCUAServerIndex) = state.DataStrings(state.Failover_OPCUAServerIndex)

        ' Failover_OPCUAEndPointIndex
        If state.SendFailover_OPCUAEndPointIndex >= 0 Then state.ValuesArray(state.SendFailover_OPCUAEndPointIndex) = state.DataStrings(state.Failover_OPCUAEndPointIndex)

        ' Failover_OPCUAUseSecurityIndex
        If state.SendFailover_OPCUAUseSecurityIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Failover_OPCUAUseSecurityIndex) = "1" Or state.DataStrings(state.Failover_OPCUAUseSecurityIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendFailover_OPCUAUseSecurityIndex) = True
            Else
                state.ValuesArray(state.SendFailover_OPCUAUseSecurityIndex) = False
            End If
        End If

        ' Failover_MTConnect_LiveDataUrlIndex
        If state.SendFailover_MTConnect_LiveDataUrlIndex >= 0 Then state.ValuesArray(state.SendFailover_MTConnect_LiveDataUrlIndex) = state.DataStrings(state.Failover_MTConnect_LiveDataUrlIndex)

        ' Failover_OPCUAUseUsernameIndex
        If state.SendFailover_OPCUAUseUsernameIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Failover_OPCUAUseUsernameIndex) = "1" Or state.DataStrings(state.Failover_OPCUAUseUsernameIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendFailover_OPCUAUseUsernameIndex) = True
            Else
                state.ValuesArray(state.SendFailover_OPCUAUseUsernameIndex) = False
            End If
        End If

        ' Failover_OPCUAAuthenticationTypeIndex
        If state.SendFailover_OPCUAAuthenticationTypeIndex >= 0 Then
            ' Text matching one of the three listed member names selects that type. Anything else,
            ' an empty cell included, becomes Anonymous with no log entry.
            Dim newValue As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
            ' Cases compare against NameOf strings, so only the exact names Anonymous, Username or
            ' Certificate select a type. A cell with spaces around the name matches none of them.
            Select Case state.DataStrings(state.Failover_OPCUAAuthenticationTypeIndex)
                Case NameOf(ClassOASProperties.OPCUAAuthenticationTypes.Anonymous)
                    newValue = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                Case NameOf(ClassOASProperties.OPCUAAuthenticationTypes.Username)
                    newValue = ClassOASProperties.OPCUAAuthenticationTypes.Username
                Case NameOf(ClassOASProperties.OPCUAAuthenticationTypes.Certificate)
                    newValue = ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                ' Case Else leaves the Anonymous preset in newValue.
                Case Else
            End Select
            ' Stored as the member name, so this slot always holds one of the three names and
            ' never the raw text. The primary OPC UA authentication type is copied as raw text
            ' instead.
            state.ValuesArray(state.SendFailover_OPCUAAuthenticationTypeIndex) = newValue.ToString
        End If

        ' Failover_OPCUAUsernameIndex
        If state.SendFailover_OPCUAUsernameIndex >= 0 Then state.ValuesArray(state.SendFailover_OPCUAUsernameIndex) = state.DataStrings(state.Failover_OPCUAUsernameIndex)

        ' Failover_OPCUAPasswordIndex
        If state.SendFailover_OPCUAPasswordIndex >= 0 Then state.ValuesArray(state.SendFailover_OPCUAPasswordIndex) = state.DataStrings(state.Failover_OPCUAPasswordIndex)

        ' Failover_OPCUAPFXCertificateFilePathIndex
        If state.SendFailover_OPCUAPFXCertificateFilePathIndex >= 0 Then state.ValuesArray(state.SendFailover_OPCUAPFXCertificateFilePathIndex) = state.DataStrings(state.Failover_OPCUAPFXCertificateFilePathIndex)

        ' Failover_OPCUAPFXCertificatePasswordIndex
        If state.SendFailover_OPCUAPFXCertificatePasswordIndex >= 0 Then state.ValuesArray(state.SendFailover_OPCUAPFXCertificatePasswordIndex) = state.DataStrings(state.Failover_OPCUAPFXCertificatePasswordIndex)


        ' HostIndex
        If state.SendHostIndex >= 0 Then state.ValuesArray(state.SendHostIndex) = state.DataStrings(state.HostIndex)

        ' Failover_HostIndex
        If state.SendFailover_HostIndex >= 0 Then state.ValuesArray(state.SendFailover_HostIndex) = state.DataStrings(state.Failover_HostIndex)

        ' SpBModeIndex
        If state.SendSpBModeIndex >= 0 Then state.ValuesArray(state.SendSpBModeIndex) = state.DataStrings(state.SpBModeIndex)

        ' SpBSCADAHostModeIndex
        If state.SendSpBSCADAHostModeIndex >= 0 Then state.ValuesArray(state.SendSpBSCADAHostModeIndex) = state.DataStrings(state.SpBSCADAHostModeIndex)

        ' SpBSCADAHostIDIndex
        If state.SendSpBSCADAHostIDIndex >= 0 Then state.ValuesArray(state.SendSpBSCADAHostIDIndex) = state.DataStrings(state.SpBSCADAHostIDIndex)

        ' SpBSubscribeIndex
        If state.SendSpBSubscribeIndex >= 0 Then state.ValuesArray(state.SendSpBSubscribeIndex) = state.DataStrings(state.SpBSubscribeIndex)

        ' SpBVersionIndex
        If state.SendSpBVersionIndex >= 0 Then state.ValuesArray(state.SendSpBVersionIndex) = state.DataStrings(state.SpBVersionIndex)

        ' SpBReorderTimeoutIndex
        If state.SendSpBReorderTimeoutIndex >= 0 Then state.ValuesArray(state.SendSpBReorderTimeoutIndex) = state.DataStrings(state.SpBReorderTimeoutIndex)

        ' AddTagsAutomaticallyIndex
        If state.SendAddTagsAutomaticallyIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.AddTagsAutomaticallyIndex) = "1" Or state.DataStrings(state.AddTagsAutomaticallyIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendAddTagsAutomaticallyIndex) = True
            Else
                state.ValuesArray(state.SendAddTagsAutomaticallyIndex) = False
            End If
        End If

        ' SpBFilterGroupsIndex
        If state.SendSpBFilterGroupsIndex >= 0 Then state.ValuesArray(state.SendSpBFilterGroupsIndex) = state.DataStrings(state.SpBFilterGroupsIndex).Split(";"c)

        ' SpBFilterEdgeNodesIndex
        If state.SendSpBFilterEdgeNodesIndex >= 0 Then state.ValuesArray(state.SendSpBFilterEdgeNodesIndex) = state.DataStrings(state.SpBFilterEdgeNodesIndex).Split(";"c)

        ' SpBFilterDevicesIndex
        If state.SendSpBFilterDevicesIndex >= 0 Then state.ValuesArray(state.SendSpBFilterDevicesIndex) = state.DataStrings(state.SpBFilterDevicesIndex).Split(";"c)

        ' SpBExcludeMetricsIndex
        If state.SendSpBExcludeMetricsIndex >= 0 Then state.ValuesArray(state.SendSpBExcludeMetricsIndex) = state.DataStrings(state.SpBExcludeMetricsIndex).Split(";"c)

        ' ---------------- Snowflake ----------------

        ' Snowflake_TransportTypeIndex
        If state.SendSnowflake_TransportTypeIndex >= 0 Then state.ValuesArray(state.SendSnowflake_TransportTypeIndex) = state.DataStrings(state.Snowflake_TransportTypeIndex)

        ' Snowflake_AccountIdentifierIndex
        If state.SendSnowflake_AccountIdentifierIndex >= 0 Then state.ValuesArray(state.SendSnowflake_AccountIdentifierIndex) = state.DataStrings(state.Snowflake_AccountIdentifierIndex)

        ' Snowflake_AccountHostOverrideIndex
        If state.SendSnowflake_AccountHostOverrideIndex >= 0 Then state.ValuesArray(state.SendSnowflake_AccountHostOverrideIndex) = state.DataStrings(state.Snowflake_AccountHostOverrideIndex)

        ' Snowflake_UserIndex
        If state.SendSnowflake_UserIndex >= 0 Then state.ValuesArray(state.SendSnowflake_UserIndex) = state.DataStrings(state.Snowflake_UserIndex)

        ' Snowflake_AuthTypeIndex
        If state.SendSnowflake_AuthTypeIndex >= 0 Then state.ValuesArray(state.SendSnowflake_AuthTypeIndex) = state.DataStrings(state.Snowflake_AuthTypeIndex)

        ' Snowflake_PrivateKeyPemIndex
        If state.SendSnowflake_PrivateKeyPemIndex >= 0 Then state.ValuesArray(state.SendSnowflake_PrivateKeyPemIndex) = state.DataStrings(state.Snowflake_PrivateKeyPemIndex)

        ' Snowflake_PrivateKeyPathIndex
        If state.SendSnowflake_PrivateKeyPathIndex >= 0 Then state.ValuesArray(state.SendSnowflake_PrivateKeyPathIndex) = state.DataStrings(state.Snowflake_PrivateKeyPathIndex)

        ' Snowflake_PrivateKeyPassphraseIndex
        If state.SendSnowflake_PrivateKeyPassphraseIndex >= 0 Then state.ValuesArray(state.SendSnowflake_PrivateKeyPassphraseIndex) = state.DataStrings(state.Snowflake_PrivateKeyPassphraseIndex)

        ' Snowflake_ProgrammaticAccessTokenIndex
        If state.SendSnowflake_ProgrammaticAccessTokenIndex >= 0 Then state.ValuesArray(state.SendSnowflake_ProgrammaticAccessTokenIndex) = state.DataStrings(state.Snowflake_ProgrammaticAccessTokenIndex)

        ' Snowflake_IngestHostOverrideIndex
        If state.SendSnowflake_IngestHostOverrideIndex >= 0 Then state.ValuesArray(state.SendSnowflake_IngestHostOverrideIndex) = state.DataStrings(state.Snowflake_IngestHostOverrideIndex)

        ' Snowflake_DatabaseIndex
        If state.SendSnowflake_DatabaseIndex >= 0 Then state.ValuesArray(state.SendSnowflake_DatabaseIndex) = state.DataStrings(state.Snowflake_DatabaseIndex)

        ' Snowflake_SchemaNameIndex
        If state.SendSnowflake_SchemaNameIndex >= 0 Then state.ValuesArray(state.SendSnowflake_SchemaNameIndex) = state.DataStrings(state.Snowflake_SchemaNameIndex)

        ' Snowflake_TableIndex
        If state.SendSnowflake_TableIndex >= 0 Then state.ValuesArray(state.SendSnowflake_TableIndex) = state.DataStrings(state.Snowflake_TableIndex)

        ' Snowflake_PipeIndex
        If state.SendSnowflake_PipeIndex >= 0 Then state.ValuesArray(state.SendSnowflake_PipeIndex) = state.DataStrings(state.Snowflake_PipeIndex)

        ' Snowflake_ChannelNameIndex
        If state.SendSnowflake_ChannelNameIndex >= 0 Then state.ValuesArray(state.SendSnowflake_ChannelNameIndex) = state.DataStrings(state.Snowflake_ChannelNameIndex)

        ' Snowflake_CreateTableIfMissingIndex
        If state.SendSnowflake_CreateTableIfMissingIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_CreateTableIfMissingIndex) = "1" Or state.DataStrings(state.Snowflake_CreateTableIfMissingIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_CreateTableIfMissingIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_CreateTableIfMissingIndex) = False
            End If
        End If

        ' Snowflake_FailOnUncommittedRowsIndex
        If state.SendSnowflake_FailOnUncommittedRowsIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_FailOnUncommittedRowsIndex) = "1" Or state.DataStrings(state.Snowflake_FailOnUncommittedRowsIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_FailOnUncommittedRowsIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_FailOnUncommittedRowsIndex) = False
            End If
        End If

        ' Snowflake_ColumnMapIndex
        If state.SendSnowflake_ColumnMapIndex >= 0 Then state.ValuesArray(state.SendSnowflake_ColumnMapIndex) = state.DataStrings(state.Snowflake_ColumnMapIndex)

        ' Snowflake_MaxRequestBytesIndex
        If state.SendSnowflake_MaxRequestBytesIndex >= 0 Then
            ' The Snowflake numeric fields log and flag on failure, unlike the Kafka ones. This
            ' one falls back to 3145728.
            Dim locInt As Integer = 3145728
            Try
                ' Example: "1048576" gives 1048576, while "1 MB" gives 3145728 and flags the row.
                locInt = Convert.ToInt32(state.DataStrings(state.Snowflake_MaxRequestBytesIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Snowflake Max Request Bytes is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSnowflake_MaxRequestBytesIndex) = locInt
        End If

        ' Snowflake_MaxLatencyMsIndex
        If state.SendSnowflake_MaxLatencyMsIndex >= 0 Then
            ' Falls back to 1000.
            Dim localInt As Integer = 1000
            Try
                ' Example: "250" gives 250, while an empty cell gives 1000 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.Snowflake_MaxLatencyMsIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Snowflake Max Latency Ms is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSnowflake_MaxLatencyMsIndex) = localInt
        End If

        ' Snowflake_CompressionIndex
        If state.SendSnowflake_CompressionIndex >= 0 Then state.ValuesArray(state.SendSnowflake_CompressionIndex) = state.DataStrings(state.Snowflake_CompressionIndex)

        ' Snowflake_RequestTimeoutMsIndex
        If state.SendSnowflake_RequestTimeoutMsIndex >= 0 Then
            ' Falls back to DriverInterfaceConfigResponseTimeoutMs, like the Kafka timeouts, but
            ' unlike them it logs and flags the row.
            Dim locInt As Integer = DriverInterfaceConfigResponseTimeoutMs
            Try
                ' The fallback is read from DriverInterfaceConfigResponseTimeoutMs when this line
                ' runs.
                locInt = Convert.ToInt32(state.DataStrings(state.Snowflake_RequestTimeoutMsIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Snowflake Request Timeout Ms is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSnowflake_RequestTimeoutMsIndex) = locInt
        End If

        ' Snowflake_MaxRetriesIndex
        If state.SendSnowflake_MaxRetriesIndex >= 0 Then
            ' Falls back to 3, and the retry backoff below falls back to 500.
            Dim localInt As Integer = 3
            Try
                ' Zero and negative counts convert without error and are stored as given.
                localInt = Convert.ToInt32(state.DataStrings(state.Snowflake_MaxRetriesIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Snowflake Max Retries is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSnowflake_MaxRetriesIndex) = localInt
        End If

        ' Snowflake_RetryBackoffMsIndex
        If state.SendSnowflake_RetryBackoffMsIndex >= 0 Then
            Dim localInt As Integer = 500
            Try
                ' Example: "1000" gives 1000, while "1s" gives 500 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.Snowflake_RetryBackoffMsIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Snowflake Retry Backoff Ms is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSnowflake_RetryBackoffMsIndex) = localInt
        End If

        ' Snowflake_EnableValidationIndex
        If state.SendSnowflake_EnableValidationIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_EnableValidationIndex) = "1" Or state.DataStrings(state.Snowflake_EnableValidationIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_EnableValidationIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_EnableValidationIndex) = False
            End If
        End If

        ' Snowflake_ValidationIntervalIndex
        If state.SendSnowflake_ValidationIntervalIndex >= 0 Then
            ' Falls back to 300 and is read with the current culture only.
            Dim localDouble As Double = 300
            Try
                ' Example: "600" gives 600.0, while "10 min" gives 300 and flags the row.
                localDouble = Convert.ToDouble(state.DataStrings(state.Snowflake_ValidationIntervalIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Snowflake Validation Interval is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' A Double is stored on both paths.
            state.ValuesArray(state.SendSnowflake_ValidationIntervalIndex) = localDouble
        End If

        ' Snowflake_ValidationErrorActionIndex
        If state.SendSnowflake_ValidationErrorActionIndex >= 0 Then state.ValuesArray(state.SendSnowflake_ValidationErrorActionIndex) = state.DataStrings(state.Snowflake_ValidationErrorActionIndex)

        ' Snowflake_Validation_RowsInsertedIndex
        If state.SendSnowflake_Validation_RowsInsertedIndex >= 0 Then
            ' Each validation statistic is a flag plus a tag column, like the communication
            ' statistics. The flag uses the "1"/TRUE rule.
            If state.DataStrings(state.Snowflake_Validation_RowsInsertedIndex) = "1" Or state.DataStrings(state.Snowflake_Validation_RowsInsertedIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_Validation_RowsInsertedIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_Validation_RowsInsertedIndex) = False
            End If
        End If

        ' Snowflake_Validation_RowsInsertedTagIndex
        If state.SendSnowflake_Validation_RowsInsertedTagIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Validation_RowsInsertedTagIndex) = state.DataStrings(state.Snowflake_Validation_RowsInsertedTagIndex)

        ' Snowflake_Validation_RowsErrorCountIndex
        If state.SendSnowflake_Validation_RowsErrorCountIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_Validation_RowsErrorCountIndex) = "1" Or state.DataStrings(state.Snowflake_Validation_RowsErrorCountIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_Validation_RowsErrorCountIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_Validation_RowsErrorCountIndex) = False
            End If
        End If

        ' Snowflake_Validation_RowsErrorCountTagIndex
        If state.SendSnowflake_Validation_RowsErrorCountTagIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Validation_RowsErrorCountTagIndex) = state.DataStrings(state.Snowflake_Validation_RowsErrorCountTagIndex)

        ' Snowflake_Validation_LastErrorMessageIndex
        If state.SendSnowflake_Validation_LastErrorMessageIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_Validation_LastErrorMessageIndex) = "1" Or state.DataStrings(state.Snowflake_Validation_LastErrorMessageIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_Validation_LastErrorMessageIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_Validation_LastErrorMessageIndex) = False
            End If
        End If

        ' Snowflake_Validation_LastErrorMessageTagIndex
        If state.SendSnowflake_Validation_LastErrorMessageTagIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Validation_LastErrorMessageTagIndex) = state.DataStrings(state.Snowflake_Validation_LastErrorMessageTagIndex)

        ' Snowflake_Validation_LatencyMsIndex
        If state.SendSnowflake_Validation_LatencyMsIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_Validation_LatencyMsIndex) = "1" Or state.DataStrings(state.Snowflake_Validation_LatencyMsIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_Validation_LatencyMsIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_Validation_LatencyMsIndex) = False
            End If
        End If

        ' Snowflake_Validation_LatencyMsTagIndex
        If state.SendSnowflake_Validation_LatencyMsTagIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Validation_LatencyMsTagIndex) = state.DataStrings(state.Snowflake_Validation_LatencyMsTagIndex)

        ' Snowflake_Validation_LastCommittedOffsetIndex
        If state.SendSnowflake_Validation_LastCommittedOffsetIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.Snowflake_Validation_LastCommittedOffsetIndex) = "1" Or state.DataStrings(state.Snowflake_Validation_LastCommittedOffsetIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSnowflake_Validation_LastCommittedOffsetIndex) = True
            Else
                state.ValuesArray(state.SendSnowflake_Validation_LastCommittedOffsetIndex) = False
            End If
        End If

        ' Snowflake_Validation_LastCommittedOffsetTagIndex
        If state.SendSnowflake_Validation_LastCommittedOffsetTagIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Validation_LastCommittedOffsetTagIndex) = state.DataStrings(state.Snowflake_Validation_LastCommittedOffsetTagIndex)

        ' Snowflake_Failover_AccountIdentifierIndex
        If state.SendSnowflake_Failover_AccountIdentifierIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_AccountIdentifierIndex) = state.DataStrings(state.Snowflake_Failover_AccountIdentifierIndex)

        ' Snowflake_Failover_AccountHostOverrideIndex
        If state.SendSnowflake_Failover_AccountHostOverrideIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_AccountHostOverrideIndex) = state.DataStrings(state.Snowflake_Failover_AccountHostOverrideIndex)

        ' Snowflake_Failover_UserIndex
        If state.SendSnowflake_Failover_UserIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_UserIndex) = state.DataStrings(state.Snowflake_Failover_UserIndex)

        ' Snowflake_Failover_PrivateKeyPemIndex
        If state.SendSnowflake_Failover_PrivateKeyPemIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_PrivateKeyPemIndex) = state.DataStrings(state.Snowflake_Failover_PrivateKeyPemIndex)

        ' Snowflake_Failover_PrivateKeyPathIndex
        If state.SendSnowflake_Failover_PrivateKeyPathIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_PrivateKeyPathIndex) = state.DataStrings(state.Snowflake_Failover_PrivateKeyPathIndex)

        ' Snowflake_Failover_PrivateKeyPassphraseIndex
        If state.SendSnowflake_Failover_PrivateKeyPassphraseIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_PrivateKeyPassphraseIndex) = state.DataStrings(state.Snowflake_Failover_PrivateKeyPassphraseIndex)

        ' Snowflake_Failover_ProgrammaticAccessTokenIndex
        If state.SendSnowflake_Failover_ProgrammaticAccessTokenIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_ProgrammaticAccessTokenIndex) = state.DataStrings(state.Snowflake_Failover_ProgrammaticAccessTokenIndex)

        ' Snowflake_Failover_DatabaseIndex
        If state.SendSnowflake_Failover_DatabaseIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_DatabaseIndex) = state.DataStrings(state.Snowflake_Failover_DatabaseIndex)

        ' Snowflake_Failover_SchemaNameIndex
        If state.SendSnowflake_Failover_SchemaNameIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_SchemaNameIndex) = state.DataStrings(state.Snowflake_Failover_SchemaNameIndex)

        ' Snowflake_Failover_TableIndex
        If state.SendSnowflake_Failover_TableIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_TableIndex) = state.DataStrings(state.Snowflake_Failover_TableIndex)

        ' Snowflake_Failover_PipeIndex
        If state.SendSnowflake_Failover_PipeIndex >= 0 Then state.ValuesArray(state.SendSnowflake_Failover_PipeIndex) = state.DataStrings(state.Snowflake_Failover_PipeIndex)


        ' MonitorFailoverIndex
        If state.SendMonitorFailoverIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.MonitorFailoverIndex) = "1" Or state.DataStrings(state.MonitorFailoverIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendMonitorFailoverIndex) = True
            Else
                state.ValuesArray(state.SendMonitorFailoverIndex) = False
            End If
        End If

        ' FailoverStateTagIndex
        If state.SendFailoverStateTagIndex >= 0 Then state.ValuesArray(state.SendFailoverStateTagIndex) = state.DataStrings(state.FailoverStateTagIndex)

        ' ForceFailoverByTagIndex
        If state.SendForceFailoverByTagIndex >= 0 Then
            ' A flag column. Its tag name is copied from the separate column that follows.
            If state.DataStrings(state.ForceFailoverByTagIndex) = "1" Or state.DataStrings(state.ForceFailoverByTagIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendForceFailoverByTagIndex) = True
            Else
                state.ValuesArray(state.SendForceFailoverByTagIndex) = False
            End If
        End If

        ' ForceFailoverTagIndex
        If state.SendForceFailoverTagIndex >= 0 Then state.ValuesArray(state.SendForceFailoverTagIndex) = state.DataStrings(state.ForceFailoverTagIndex)

        ' SNMP_PortIndex
        If state.SendSNMP_PortIndex >= 0 Then
            ' SNMP ports fall back to 161 here and to 162 for traps below.
            Dim localInt As Integer = 161
            Try
                ' Example: "1161" gives 1161, while "snmp" gives 161 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.SNMP_PortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " SNMP Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSNMP_PortIndex) = localInt
        End If

        ' SNMP_VersionIndex
        If state.SendSNMP_VersionIndex >= 0 Then state.ValuesArray(state.SendSNMP_VersionIndex) = state.DataStrings(state.SNMP_VersionIndex)

        ' SNMP_ReadCommunityIndex
        If state.SendSNMP_ReadCommunityIndex >= 0 Then state.ValuesArray(state.SendSNMP_ReadCommunityIndex) = state.DataStrings(state.SNMP_ReadCommunityIndex)

        ' SNMP_WriteCommunityIndex
        If state.SendSNMP_WriteCommunityIndex >= 0 Then state.ValuesArray(state.SendSNMP_WriteCommunityIndex) = state.DataStrings(state.SNMP_WriteCommunityIndex)

        ' SNMP_V3UserIndex
        If state.SendSNMP_V3UserIndex >= 0 Then state.ValuesArray(state.SendSNMP_V3UserIndex) = state.DataStrings(state.SNMP_V3UserIndex)

        ' SNMP_V3AuthProtocolIndex
        If state.SendSNMP_V3AuthProtocolIndex >= 0 Then state.ValuesArray(state.SendSNMP_V3AuthProtocolIndex) = state.DataStrings(state.SNMP_V3AuthProtocolIndex)

        ' SNMP_V3AuthPasswordIndex
        If state.SendSNMP_V3AuthPasswordIndex >= 0 Then state.ValuesArray(state.SendSNMP_V3AuthPasswordIndex) = state.DataStrings(state.SNMP_V3AuthPasswordIndex)

        ' SNMP_V3PrivProtocolIndex
        If state.SendSNMP_V3PrivProtocolIndex >= 0 Then state.ValuesArray(state.SendSNMP_V3PrivProtocolIndex) = state.DataStrings(state.SNMP_V3PrivProtocolIndex)

        ' SNMP_V3PrivPasswordIndex
        If state.SendSNMP_V3PrivPasswordIndex >= 0 Then state.ValuesArray(state.SendSNMP_V3PrivPasswordIndex) = state.DataStrings(state.SNMP_V3PrivPasswordIndex)

        ' SNMP_V3ContextNameIndex
        If state.SendSNMP_V3ContextNameIndex >= 0 Then state.ValuesArray(state.SendSNMP_V3ContextNameIndex) = state.DataStrings(state.SNMP_V3ContextNameIndex)

        ' SNMP_MaxOidsPerRequestIndex
        If state.SendSNMP_MaxOidsPerRequestIndex >= 0 Then
            ' Falls back to 20; max repetitions falls back to 10 and the timeout to 3000.
            Dim localInt As Integer = 20
            Try
                ' Example: "50" gives 50, while an empty cell gives 20 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.SNMP_MaxOidsPerRequestIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " SNMP Max OIDs Per Request is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSNMP_MaxOidsPerRequestIndex) = localInt
        End If

        ' SNMP_MaxRepetitionsIndex
        If state.SendSNMP_MaxRepetitionsIndex >= 0 Then
            Dim localInt As Integer = 10
            Try
                ' Falls back to 10.
                localInt = Convert.ToInt32(state.DataStrings(state.SNMP_MaxRepetitionsIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " SNMP Max Repetitions is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSNMP_MaxRepetitionsIndex) = localInt
        End If

        ' SNMP_TimeoutIndex
        If state.SendSNMP_TimeoutIndex >= 0 Then
            Dim localInt As Integer = 3000
            Try
                ' Falls back to 3000, and the value is in whatever unit the interface applies to
                ' this column.
                localInt = Convert.ToInt32(state.DataStrings(state.SNMP_TimeoutIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " SNMP Timeout is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSNMP_TimeoutIndex) = localInt
        End If

        ' SNMP_ReceiveTrapsIndex
        If state.SendSNMP_ReceiveTrapsIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.SNMP_ReceiveTrapsIndex) = "1" Or state.DataStrings(state.SNMP_ReceiveTrapsIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendSNMP_ReceiveTrapsIndex) = True
            Else
                state.ValuesArray(state.SendSNMP_ReceiveTrapsIndex) = False
            End If
        End If

        ' SNMP_TrapPortIndex
        If state.SendSNMP_TrapPortIndex >= 0 Then
            Dim localInt As Integer = 162
            Try
                ' Falls back to 162.
                localInt = Convert.ToInt32(state.DataStrings(state.SNMP_TrapPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " SNMP Trap Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendSNMP_TrapPortIndex) = localInt
        End If

        ' MongoDBPortIndex
        If state.SendMongoDBPortIndex >= 0 Then
            ' Falls back to 27017, and the InfluxDB port below falls back to 8086.
            Dim localInt As Integer = 27017
            Try
                ' Example: "27018" gives 27018, while "mongo" gives 27017 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.MongoDBPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " MongoDB Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendMongoDBPortIndex) = localInt
        End If

        ' InfluxDBPortIndex
        If state.SendInfluxDBPortIndex >= 0 Then
            Dim localInt As Integer = 8086
            Try
                ' Falls back to 8086.
                localInt = Convert.ToInt32(state.DataStrings(state.InfluxDBPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " InfluxDB Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendInfluxDBPortIndex) = localInt
        End If

        ' InfluxDBVersionIndex
        If state.SendInfluxDBVersionIndex >= 0 Then state.ValuesArray(state.SendInfluxDBVersionIndex) = state.DataStrings(state.InfluxDBVersionIndex)

        ' InfluxDBUrlIndex
        If state.SendInfluxDBUrlIndex >= 0 Then state.ValuesArray(state.SendInfluxDBUrlIndex) = state.DataStrings(state.InfluxDBUrlIndex)

        ' InfluxDBBucketIndex
        If state.SendInfluxDBBucketIndex >= 0 Then state.ValuesArray(state.SendInfluxDBBucketIndex) = state.DataStrings(state.InfluxDBBucketIndex)

        ' InfluxDBOrgIndex
        If state.SendInfluxDBOrgIndex >= 0 Then state.ValuesArray(state.SendInfluxDBOrgIndex) = state.DataStrings(state.InfluxDBOrgIndex)

        ' InfluxDBTokenIndex
        If state.SendInfluxDBTokenIndex >= 0 Then state.ValuesArray(state.SendInfluxDBTokenIndex) = state.DataStrings(state.InfluxDBTokenIndex)

        ' UrlIndex
        If state.SendUrlIndex >= 0 Then state.ValuesArray(state.SendUrlIndex) = state.DataStrings(state.UrlIndex)

        ' SecretKeyIndex
        If state.SendSecretKeyIndex >= 0 Then state.ValuesArray(state.SendSecretKeyIndex) = state.DataStrings(state.SecretKeyIndex)

        ' AmazonRegionIndex
        If state.SendAmazonRegionIndex >= 0 Then state.ValuesArray(state.SendAmazonRegionIndex) = state.DataStrings(state.AmazonRegionIndex)

        ' ClusterIndex
        If state.SendClusterIndex >= 0 Then state.ValuesArray(state.SendClusterIndex) = state.DataStrings(state.ClusterIndex)

        ' AccessKeyIndex
        If state.SendAccessKeyIndex >= 0 Then state.ValuesArray(state.SendAccessKeyIndex) = state.DataStrings(state.AccessKeyIndex)

        ' RedshiftPortIndex
        If state.SendRedshiftPortIndex >= 0 Then
            ' Falls back to 5439.
            Dim localInt As Integer = 5439
            Try
                ' Example: "5440" gives 5440, while an empty cell gives 5439 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.RedshiftPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " Redshift Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendRedshiftPortIndex) = localInt
        End If

        ' oBIX_LobbyUrlIndex
        If state.SendoBIX_LobbyUrlIndex >= 0 Then state.ValuesArray(state.SendoBIX_LobbyUrlIndex) = state.DataStrings(state.oBIX_LobbyUrlIndex)

        ' Failover_oBIX_LobbyUrlIndex
        If state.SendFailover_oBIX_LobbyUrlIndex >= 0 Then state.ValuesArray(state.SendFailover_oBIX_LobbyUrlIndex) = state.DataStrings(state.Failover_oBIX_LobbyUrlIndex)

        ' oBIX_VersionIndex
        If state.SendoBIX_VersionIndex >= 0 Then
            ' Blank or whitespace-only text is passed through without validation.
            If state.DataStrings(state.oBIX_VersionIndex).Trim() <> "" Then
                ' Text that oBIXTryEnumText rejects is logged and flagged. The parsed value is
                ' discarded, because Nothing is passed in its place.
                If Not ClassDriverInterface.oBIXTryEnumText(Of ClassOASProperties.oBIXVersions)(state.DataStrings(state.oBIX_VersionIndex), Nothing) Then
                    ' Logged only when m_LogErrors is set, while the ErrorString entry below is
                    ' always made.
                    If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Version is invalid")
                    If state.ErrorString = "" Then
                        state.ErrorString += state.RowIndex.ToString()
                    Else
                        state.ErrorString += ", " & state.RowIndex.ToString()
                    End If
                End If
            End If
            ' The raw cell text is stored whether or not it passed validation, so a flagged row
            ' still sends exactly what the file held.
            state.ValuesArray(state.SendoBIX_VersionIndex) = state.DataStrings(state.oBIX_VersionIndex)
        End If

        ' oBIX_BindingIndex
        If state.SendoBIX_BindingIndex >= 0 Then
            ' The Trim only decides whether to validate. The text given to oBIXTryEnumText and the
            ' stored text both keep their spaces.
            If state.DataStrings(state.oBIX_BindingIndex).Trim() <> "" Then
                ' The same generic helper validates each oBIX enum column, with the enum type as
                ' its type argument.
                If Not ClassDriverInterface.oBIXTryEnumText(Of ClassOASProperties.oBIXBindings)(state.DataStrings(state.oBIX_BindingIndex), Nothing) Then
                    If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Binding is invalid")
                    If state.ErrorString = "" Then
                        state.ErrorString += state.RowIndex.ToString()
                    Else
                        state.ErrorString += ", " & state.RowIndex.ToString()
                    End If
                End If
            End If
            ' The raw text is stored even when validation failed, as with the version column.
            state.ValuesArray(state.SendoBIX_BindingIndex) = state.DataStrings(state.oBIX_BindingIndex)
        End If

        ' oBIX_EncodingIndex
        If state.SendoBIX_EncodingIndex >= 0 Then
            ' Blank text skips validation and is stored as is.
            If state.DataStrings(state.oBIX_EncodingIndex).Trim() <> "" Then
                ' Validated against ClassOASProperties.oBIXEncodings.
                If Not ClassDriverInterface.oBIXTryEnumText(Of ClassOASProperties.oBIXEncodings)(state.DataStrings(state.oBIX_EncodingIndex), Nothing) Then
                    If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Encoding is invalid")
                    If state.ErrorString = "" Then
                        state.ErrorString += state.RowIndex.ToString()
                    Else
                        state.ErrorString += ", " & state.RowIndex.ToString()
                    End If
                End If
            End If
            ' The raw text is stored whatever the validation outcome.
            state.ValuesArray(state.SendoBIX_EncodingIndex) = state.DataStrings(state.oBIX_EncodingIndex)
        End If

        ' oBIX_ReadModeIndex
        If state.SendoBIX_ReadModeIndex >= 0 Then
            ' Blank text skips validation and is stored as is.
            If state.DataStrings(state.oBIX_ReadModeIndex).Trim() <> "" Then
                ' Validated against ClassOASProperties.oBIXReadModes.
                If Not ClassDriverInterface.oBIXTryEnumText(Of ClassOASProperties.oBIXReadModes)(state.DataStrings(state.oBIX_ReadModeIndex), Nothing) Then
                    If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Read Mode is invalid")
                    If state.ErrorString = "" Then
                        state.ErrorString += state.RowIndex.ToString()
                    Else
                        state.ErrorString += ", " & state.RowIndex.ToString()
                    End If
                End If
            End If
            ' The raw text is stored whatever the validation outcome.
            state.ValuesArray(state.SendoBIX_ReadModeIndex) = state.DataStrings(state.oBIX_ReadModeIndex)
        End If

        ' oBIX_WatchLeaseIndex
        If state.SendoBIX_WatchLeaseIndex >= 0 Then
            ' Watch lease falls back to 60 and max items per request to 100.
            Dim localInt As Integer = 60
            Try
                ' Example: "120" gives 120, while "2m" gives 60 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.oBIX_WatchLeaseIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Watch Lease is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendoBIX_WatchLeaseIndex) = localInt
        End If

        ' oBIX_MaxItemsPerRequestIndex
        If state.SendoBIX_MaxItemsPerRequestIndex >= 0 Then
            Dim localInt As Integer = 100
            Try
                ' Falls back to 100.
                localInt = Convert.ToInt32(state.DataStrings(state.oBIX_MaxItemsPerRequestIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Max Items Per Request is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendoBIX_MaxItemsPerRequestIndex) = localInt
        End If

        ' oBIX_ImportAlarmsIndex
        If state.SendoBIX_ImportAlarmsIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.oBIX_ImportAlarmsIndex) = "1" Or state.DataStrings(state.oBIX_ImportAlarmsIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendoBIX_ImportAlarmsIndex) = True
            Else
                state.ValuesArray(state.SendoBIX_ImportAlarmsIndex) = False
            End If
        End If

        ' oBIX_AlarmSubjectHrefIndex
        If state.SendoBIX_AlarmSubjectHrefIndex >= 0 Then state.ValuesArray(state.SendoBIX_AlarmSubjectHrefIndex) = state.DataStrings(state.oBIX_AlarmSubjectHrefIndex)

        ' oBIX_AlarmTypeIndex
        If state.SendoBIX_AlarmTypeIndex >= 0 Then
            If state.DataStrings(state.oBIX_AlarmTypeIndex).Trim() <> "" Then
                ' Alarm type is validated against ClassOASProperties.AEAlarmTypes through the same
                ' generic helper as the oBIX enums.
                If Not ClassDriverInterface.oBIXTryEnumText(Of ClassOASProperties.AEAlarmTypes)(state.DataStrings(state.oBIX_AlarmTypeIndex), Nothing) Then
                    If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Alarm Type is invalid")
                    If state.ErrorString = "" Then
                        state.ErrorString += state.RowIndex.ToString()
                    Else
                        state.ErrorString += ", " & state.RowIndex.ToString()
                    End If
                End If
            End If
            ' The raw text is stored whatever the validation outcome.
            state.ValuesArray(state.SendoBIX_AlarmTypeIndex) = state.DataStrings(state.oBIX_AlarmTypeIndex)
        End If

        ' oBIX_AlarmGroupSourceIndex
        If state.SendoBIX_AlarmGroupSourceIndex >= 0 Then
            If state.DataStrings(state.oBIX_AlarmGroupSourceIndex).Trim() <> "" Then
                ' Validated against ClassOASProperties.oBIXAlarmGroupSources.
                If Not ClassDriverInterface.oBIXTryEnumText(Of ClassOASProperties.oBIXAlarmGroupSources)(state.DataStrings(state.oBIX_AlarmGroupSourceIndex), Nothing) Then
                    If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Alarm Group Source is invalid")
                    If state.ErrorString = "" Then
                        state.ErrorString += state.RowIndex.ToString()
                    Else
                        state.ErrorString += ", " & state.RowIndex.ToString()
                    End If
                End If
            End If
            ' The raw text is stored whatever the validation outcome.
            state.ValuesArray(state.SendoBIX_AlarmGroupSourceIndex) = state.DataStrings(state.oBIX_AlarmGroupSourceIndex)
        End If

        ' oBIX_AlarmGroupIndex
        If state.SendoBIX_AlarmGroupIndex >= 0 Then state.ValuesArray(state.SendoBIX_AlarmGroupIndex) = state.DataStrings(state.oBIX_AlarmGroupIndex)

        ' oBIX_AlarmGroupChildIndex
        If state.SendoBIX_AlarmGroupChildIndex >= 0 Then state.ValuesArray(state.SendoBIX_AlarmGroupChildIndex) = state.DataStrings(state.oBIX_AlarmGroupChildIndex)

        ' oBIX_AlarmPriorityChildIndex
        If state.SendoBIX_AlarmPriorityChildIndex >= 0 Then state.ValuesArray(state.SendoBIX_AlarmPriorityChildIndex) = state.DataStrings(state.oBIX_AlarmPriorityChildIndex)

        ' oBIX_AlarmDefaultPriorityIndex
        If state.SendoBIX_AlarmDefaultPriorityIndex >= 0 Then
            ' Falls back to 1.
            Dim localInt As Integer = 1
            Try
                ' Example: "5" gives 5, while "high" gives 1 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.oBIX_AlarmDefaultPriorityIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " oBIX Alarm Default Priority is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendoBIX_AlarmDefaultPriorityIndex) = localInt
        End If

        ' oBIX_AlarmAckRemoteIndex
        If state.SendoBIX_AlarmAckRemoteIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.oBIX_AlarmAckRemoteIndex) = "1" Or state.DataStrings(state.oBIX_AlarmAckRemoteIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendoBIX_AlarmAckRemoteIndex) = True
            Else
                state.ValuesArray(state.SendoBIX_AlarmAckRemoteIndex) = False
            End If
        End If


        ' BACnet_LocalAddressIndex
        If state.SendBACnet_LocalAddressIndex >= 0 Then state.ValuesArray(state.SendBACnet_LocalAddressIndex) = state.DataStrings(state.BACnet_LocalAddressIndex)

        ' BACnet_LocalPortIndex
        If state.SendBACnet_LocalPortIndex >= 0 Then
            ' Falls back to 47808.
            Dim localInt As Integer = 47808
            Try
                ' Example: "47809" gives 47809, while "bac0" gives 47808 and flags the row.
                localInt = Convert.ToInt32(state.DataStrings(state.BACnet_LocalPortIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " BACnet Local Port is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendBACnet_LocalPortIndex) = localInt
        End If

        ' BACnet_UseBBMDIndex
        If state.SendBACnet_UseBBMDIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.BACnet_UseBBMDIndex) = "1" Or state.DataStrings(state.BACnet_UseBBMDIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendBACnet_UseBBMDIndex) = True
            Else
                state.ValuesArray(state.SendBACnet_UseBBMDIndex) = False
            End If
        End If

        ' BACnet_BBMDAddressIndex
        If state.SendBACnet_BBMDAddressIndex >= 0 Then state.ValuesArray(state.SendBACnet_BBMDAddressIndex) = state.DataStrings(state.BACnet_BBMDAddressIndex)

        ' BACnet_BBMDTimeToLiveIndex
        If state.SendBACnet_BBMDTimeToLiveIndex >= 0 Then
            ' BBMD time to live falls back to 60, and the discovery cache lifetime below to 3600.
            Dim localInt As Integer = 60
            Try
                ' Falls back to 60.
                localInt = Convert.ToInt32(state.DataStrings(state.BACnet_BBMDTimeToLiveIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " BACnet BBMD Time To Live is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendBACnet_BBMDTimeToLiveIndex) = localInt
        End If

        ' BACnet_DiscoveryCacheLifetimeIndex
        If state.SendBACnet_DiscoveryCacheLifetimeIndex >= 0 Then
            Dim localInt As Integer = 3600
            Try
                ' Falls back to 3600.
                localInt = Convert.ToInt32(state.DataStrings(state.BACnet_DiscoveryCacheLifetimeIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " BACnet Discovery Cache Lifetime is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendBACnet_DiscoveryCacheLifetimeIndex) = localInt
        End If

        ' BACnet_EnableCOVIndex
        If state.SendBACnet_EnableCOVIndex >= 0 Then
            ' A flag column.
            If state.DataStrings(state.BACnet_EnableCOVIndex) = "1" Or state.DataStrings(state.BACnet_EnableCOVIndex).ToUpper = "TRUE" Then
                state.ValuesArray(state.SendBACnet_EnableCOVIndex) = True
            Else
                state.ValuesArray(state.SendBACnet_EnableCOVIndex) = False
            End If
        End If

        ' BACnet_COVLifetimeIndex
        If state.SendBACnet_COVLifetimeIndex >= 0 Then
            ' COV lifetime falls back to 300, and max objects per read below to 20.
            Dim localInt As Integer = 300
            Try
                ' Falls back to 300.
                localInt = Convert.ToInt32(state.DataStrings(state.BACnet_COVLifetimeIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " BACnet COV Lifetime is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendBACnet_COVLifetimeIndex) = localInt
        End If


        ' BACnet_MaxObjectsPerReadIndex
        If state.SendBACnet_MaxObjectsPerReadIndex >= 0 Then
            Dim localInt As Integer = 20
            Try
                ' Falls back to 20.
                localInt = Convert.ToInt32(state.DataStrings(state.BACnet_MaxObjectsPerReadIndex))
            Catch ex As Exception
                If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " BACnet Max Objects Per Read is invalid")
                If state.ErrorString = "" Then
                    state.ErrorString += state.RowIndex.ToString()
                Else
                    state.ErrorString += ", " & state.RowIndex.ToString()
                End If
            End Try
            ' The slot receives an Integer on both paths.
            state.ValuesArray(state.SendBACnet_MaxObjectsPerReadIndex) = localInt
        End If


        ' UDI List Indexes
        If state.SendUDIColumnIndexes.Count > 0 Then
            ' UDI columns are held in parallel lists indexed by j. SendUDIColumnIndexes,
            ' UDIColumnIndexes, UDIColumnNames, UDIDriverTypeNames and UDIPropertyNames must have
            ' the same length and order.
            For j As Integer = 0 To state.SendUDIColumnIndexes.Count - 1
                ' Reset for each UDI column, so one column's success cannot skip the raw-text
                ' fallback for the next column.
                Dim UDISet As Boolean = False
                ' A column name not found in AllDriverUDICSVImportIndexHashtable skips conversion
                ' and is stored as raw text below.
                If OASUDI.m_UDIDriverSDK.AllDriverUDICSVImportIndexHashtable.ContainsKey(state.UDIColumnNames(j)) Then
                    ' tmpDriverIndex indexes the SDK's parallel lists AllDriverUDIPropertyIsEnum
                    ' and AllDriverUDIPropertyTypeList, so the hashtable's values must line up
                    ' with those lists.
                    Dim tmpDriverIndex As Integer = OASUDI.m_UDIDriverSDK.AllDriverUDICSVImportIndexHashtable(state.UDIColumnNames(j))
                    ' Enum properties are never converted here; their raw cell text is stored.
                    If Not OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyIsEnum(tmpDriverIndex) Then
                        ' Only non-enum UDI properties reach this conversion attempt.
                        Try
                            ' Convert.ChangeType uses the current culture and the target type's
                            ' own parser, not the flag rule used above. For a Boolean property,
                            ' "True" or "false" converts, but "1" fails and is logged.
                            state.ValuesArray(state.SendUDIColumnIndexes(j)) = Convert.ChangeType(state.DataStrings(state.UDIColumnIndexes(j)), OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyTypeList(tmpDriverIndex))
                            ' Set only after a successful conversion. On failure the fallback
                            ' below still writes the raw text.
                            UDISet = True
                        Catch ex As Exception
                            ' Unlike the fixed columns, the log text is built from
                            ' UDIDriverTypeNames and UDIPropertyNames, so each UDI column gets its
                            ' own message.
                            If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " " & state.UDIDriverTypeNames(j) & " - " & state.UDIPropertyNames(j) & " is invalid")
                            If state.ErrorString = "" Then
                                state.ErrorString += state.RowIndex.ToString()
                            Else
                                state.ErrorString += ", " & state.RowIndex.ToString()
                            End If
                        End Try
                    End If
                End If

                ' Every UDI slot is written on every row, either with the converted value or with
                ' the raw cell text. A failed conversion is reported, but the raw text is still
                ' sent.
                If Not UDISet Then
                    ' The destination slot for this UDI column.
                    Dim i1 As Integer = state.SendUDIColumnIndexes(j)
                    ' The source cell for this UDI column in DataStrings.
                    Dim i2 As Integer = state.UDIColumnIndexes(j)
                    ' Raw text is stored for enum properties, for names missing from the
                    ' hashtable, and after a failed conversion.
                    state.ValuesArray(i1) = state.DataStrings(i2)
                End If
            Next
        End If


        ' Check Name before adding to Driver Interfaces
        Dim dbRefusal As String = Nothing
        ' Stays Nothing when the name is not yet in m_DriverInterfaces.
        Dim tmpI As IDriverInterface = Nothing
        ' TryGetValue only supplies any existing interface to oBIXNameRefusal. The
        ' create-or-update step below looks the name up again.
        DriverInterfaceManager.Instance.m_DriverInterfaces.TryGetValue(state.DBName, tmpI)
        ' Runs after every cell has been converted, so a refused row may already be in ErrorString
        ' for a bad cell and is then listed again. TryCast yields Nothing when the existing
        ' interface is not a ClassDriverInterface.
        dbRefusal = ClassDriverInterface.oBIXNameRefusal(state.DBName, state.ParameterTypeStrings.ToArray(), state.ValuesArray, TryCast(tmpI, ClassDriverInterface))

        ' Any return other than Nothing is treated as a refusal, and its text is used as the
        ' reason in the log and in Refusals.
        If dbRefusal IsNot Nothing Then
            ' Logged only when m_LogErrors is set, while ErrorString and Refusals are always
            ' updated.
            If m_LogErrors Then LogError("CSV Import for Driver Interfaces error in row " & state.RowIndex.ToString & " " & dbRefusal)
            If state.ErrorString = "" Then
                state.ErrorString += state.RowIndex.ToString()
            Else
                state.ErrorString += ", " & state.RowIndex.ToString()
            End If
            ' Refusals gets a readable "Row N: reason" line, whereas ErrorString only lists row
            ' numbers.
            state.Refusals.Add("Row " & state.RowIndex.ToString & ": " & dbRefusal)
            ' A refused row creates and updates nothing and changes neither counter.
            Exit Sub
        End If

        ' Reset for each row so that the previous row's outcome cannot decide this row's counter.
        state.DBAdded = False
        ' Creation, insertion and the license refresh share one Try, so DBAdded is only True once
        ' Add has completed.
        Try
            ' An existing name is updated rather than added. A name repeated later in the same
            ' file therefore updates the interface the earlier row created, and counts once as
            ' added and once as updated.
            If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(state.DBName) Then
                ' The object already in the dictionary is updated through SetProperties rather
                ' than replaced.
                state.localDriverInterface = DriverInterfaceManager.Instance.m_DriverInterfaces(state.DBName)
                ' Receives the same ParameterTypeStrings and ValuesArray that the constructor
                ' receives in the other branch, so both paths work from identical inputs.
                state.localDriverInterface.SetProperties(state.ParameterTypeStrings.ToArray, state.ValuesArray, 2)
            Else
                ' Constructed before Add, so if construction throws, nothing is added to the
                ' dictionary.
                state.localDriverInterface = New ClassDriverInterface(state.ParameterTypeStrings.ToArray, state.ValuesArray)
                ' Added under DBName, the same key tested above.
                DriverInterfaceManager.Instance.m_DriverInterfaces.Add(state.DBName, state.localDriverInterface)
                ' Set only after Add has returned.
                state.DBAdded = True

                ' The license is refreshed only when a new interface is created and its driver
                ' type is not yet in AllocatedDrivers. Updates to existing interfaces never
                ' trigger it.
                If OASLicense.RunningUnderLicenseHub AndAlso Not OASLicense.LicenseHubResponse.AllocatedDrivers.Contains(state.localDriverInterface.DriverTypeAsString) Then
                    ' Runs inside the same Try as the Add, after DBAdded is already True.
                    OASLicenseHub.Utils.LicenseHubUtils.UpdateLicense()
                End If
            End If
        Catch ex As Exception

        End Try

        ' Every row that reaches this point increments exactly one of the two counters.
        If state.DBAdded Then
            ' Counts a newly created interface.
            state.NumberOfDBsAdd += 1
        Else
            ' Counts an updated interface. This is also the outcome whenever DBAdded stayed False.
            state.NumberOfDBsUpdated += 1
        End If

    End Sub
#End Region


End Class
