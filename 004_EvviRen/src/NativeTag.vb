' Wraps one libplctag tag handle and decodes a PLC tag's data buffer by byte offset. A constructor
' creates the handle with plc_tag_create and throws if the library returns a negative code.
' ReadTag or ReadAsync then fills the library's local buffer from the PLC and records the status
' that Status exposes. After that, the Get methods decode integers, floats, bits, Rockwell timer,
' counter and control words and several string layouts from that buffer, so their values reflect
' the most recent read, and the Set methods change the same buffer. All members share the handle
' and a disposed flag, Dispose destroys the handle once, and diagnostics go out through the Debug,
' Warning and Error events.
Imports System.Text

Public Class NativeTag
    Implements IDisposable

    ''' <summary>
    ''' Native handle returned by plc_tag_create. Every constructor throws when it is negative, so
    ''' any instance that exists holds a non-negative handle, which is passed to every libplctag
    ''' call until Dispose destroys it.
    ''' </summary>
    Private ReadOnly _tagHandle As Integer
    ''' <summary>
    ''' Checked at the top of the methods that throw ObjectDisposedException; Dispose sets it so
    ''' that the handle is destroyed only once.
    ''' </summary>
    Private _disposed As Boolean = False
    ''' <summary>
    ''' Status code of the most recent ReadTag or ReadAsync call; it stays -1 until the first read,
    ''' and the Status property returns it.
    ''' </summary>
    Private _lastStatus As Integer = -1
    ''' <summary>
    ''' Creates the handle with a fixed 5000 ms creation timeout. A negative return is a libplctag
    ''' error code: GetErrorMessage turns it into its constant name, it is raised through Error,
    ''' then thrown as InvalidOperationException so that no instance exists without a valid handle.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New()
        _tagHandle = LibPlcTagMethods.plc_tag_create(connectionString, 5000)
        If _tagHandle < 0 Then
            Dim errorMsg As String = GetErrorMessage(_tagHandle)
            RaiseEvent [Error]($"Failed to create tag: {errorMsg}", Nothing)
            Throw New InvalidOperationException($"Failed to create tag: {errorMsg}")
        End If
    End Sub
    ''' <summary>
    ''' Follows the same path as the single-argument constructor, with the same 5000 ms timeout and
    ''' the same Error event and exception on a negative handle.
    ''' </summary>
    Public Sub New(connectionString As String, dataSize As Integer)
        _tagHandle = LibPlcTagMethods.plc_tag_create(connectionString, 5000)

        If _tagHandle < 0 Then
            Dim errorMsg As String = GetErrorMessage(_tagHandle)
            RaiseEvent [Error]($"Failed to create tag: {errorMsg}", Nothing)
            Throw New InvalidOperationException($"Failed to create tag: {errorMsg}")
        End If
    End Sub
    ''' <summary>
    ''' Lets the caller pick the creation timeout in milliseconds. On a negative handle it throws
    ''' InvalidOperationException with the decoded error name but raises no Error event first.
    ''' </summary>
    Public Sub New(connectionString As String, createTimeoutMs As Integer, validate As Boolean)
        _tagHandle = LibPlcTagMethods.plc_tag_create(connectionString, createTimeoutMs)

        If _tagHandle < 0 Then
            Dim errorMsg As String = GetErrorMessage(_tagHandle)
            Throw New InvalidOperationException($"Failed to create tag handle: {errorMsg}")
        End If
    End Sub

    ' Core read method
    Public Function ReadTag(timeoutMs As Integer) As Integer
        ' Waits for up to timeoutMs while libplctag refreshes the local buffer, and returns the
        ' raw status, where 0 means the buffer now holds fresh data. The status is stored for the
        ' Status property before it is checked. Any non-zero value, for example a timeout code, is
        ' reported through Warning with its decoded name rather than thrown.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Dim result As Integer = LibPlcTagMethods.plc_tag_read(_tagHandle, timeoutMs)
        _lastStatus = result

        If result <> 0 Then
            RaiseEvent Warning($"Tag read failed with code: {result} ({GetErrorMessage(result)})")
        End If

        Return result
    End Function
    ''' <summary>
    ''' Performs the same read as ReadTag but maps the status to a Boolean, True only for 0. The
    ''' native call runs on the calling thread before the Task is built, so the returned Task is
    ''' already completed and awaiting it continues synchronously.
    ''' </summary>
    Public Function ReadAsync(timeoutMs As Integer) As Task(Of Boolean)
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Dim result As Integer = LibPlcTagMethods.plc_tag_read(_tagHandle, timeoutMs)
        _lastStatus = result
        If result <> 0 Then
            RaiseEvent Warning($"Tag read failed with code: {result} ({GetErrorMessage(result)})")
            Return Task.FromResult(False)
        End If
        Return Task.FromResult(True)
    End Function
    ''' <summary>
    ''' Returns the size in bytes of the tag's local buffer as libplctag reports it. The array-bit
    ''' path of GetBOOL uses it to check that four bytes exist at an offset.
    ''' </summary>
    Public Function GetSize() As Integer
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return LibPlcTagMethods.plc_tag_get_size(_tagHandle)
    End Function
    ' Timer PRE extraction
    Public Function GetTimerPRE(baseOffset As Integer) As Integer
        ' Reads the signed 32-bit DINT four bytes past the structure start; for example, a timer
        ' at base offset 12 yields its PRE from bytes 16 to 19.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        ' PRE is at offset base+4
        Dim preCompOffset As Integer = baseOffset + 4
        Dim preValue As Integer = plc_tag_get_int32(_tagHandle, preCompOffset)

        RaiseEvent Debug($"Timer PRE extraction: offset={preCompOffset}, value={preValue}")
        Return preValue
    End Function

    ' Timer ACC extraction
    Public Function GetTimerACC(baseOffset As Integer) As Integer
        ' Reads the same four bytes twice: once unsigned, only to show them in hex in the Debug
        ' message, and once signed as the returned value. For example, bytes E8 03 00 00 give
        ' statusWord 0x000003E8 and ACC 1000 when decoded little-endian.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        ' ACC is read from offset base+8
        Dim accOffset As Integer = baseOffset + 8
        ' The DWORD at base+8 holds only ACC. The EN, TT and DN flags read below are in bits 31,
        ' 30 and 29 of the control DWORD at base+0.
        Dim statusWord As UInteger = plc_tag_get_uint32(_tagHandle, accOffset)

        ' ACC is the whole DWORD, read as a signed value
        Dim accValue As Integer = plc_tag_get_int32(_tagHandle, accOffset)

        RaiseEvent Debug($"Timer ACC extraction: offset={accOffset}, statusWord=0x{statusWord:X8}, masked={accValue}")
        Return accValue
    End Function

    ' Timer EN bit extraction  
    Public Function GetTimerEN(baseOffset As Integer) As Boolean
        ' Reads the control DWORD at base+0. The flag lives in its top byte.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        ' Status bits are in CTRL DWORD at base+0
        Dim statusOffset As Integer = baseOffset + 0

        ' Read as individual bytes to avoid sign extension issues
        Dim byte0 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 0)
        ' Byte 0 is taken as least significant, so buffer bytes 00 00 00 80 rebuild to 0x80000000
        ' and EN comes out True, while 00 00 00 7F leaves bit 31 clear and gives False.
        Dim byte1 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 1)
        Dim byte2 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 2)
        Dim byte3 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 3)

        ' Reconstruct the DWORD value manually
        Dim statusWord As UInteger = CUInt(byte0) Or (CUInt(byte1) << 8) Or (CUInt(byte2) << 16) Or (CUInt(byte3) << 24)

        ' EN is bit 31 (most significant bit) 
        Dim enValue As Boolean = (statusWord And &H80000000UL) <> 0

        RaiseEvent Debug($"Timer EN extraction: offset={statusOffset}, statusWord={statusWord:X8}, EN={enValue}")
        Return enValue
    End Function

    ' Timer TT bit extraction
    Public Function GetTimerTT(baseOffset As Integer) As Boolean
        ' Rebuilds the same control DWORD as GetTimerEN and tests only bit 30, mask 0x40000000;
        ' for example, a top byte of 0xC0 sets both EN and TT.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        Dim statusOffset As Integer = baseOffset + 0

        ' Read as individual bytes to avoid sign extension issues
        Dim byte0 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 0)
        Dim byte1 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 1)
        Dim byte2 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 2)
        Dim byte3 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 3)

        Dim statusWord As UInteger = CUInt(byte0) Or (CUInt(byte1) << 8) Or (CUInt(byte2) << 16) Or (CUInt(byte3) << 24)

        ' TT is bit 30
        Dim ttValue As Boolean = (statusWord And &H40000000UL) <> 0

        RaiseEvent Debug($"Timer TT extraction: offset={statusOffset}, statusWord={statusWord:X8}, TT={ttValue}")
        Return ttValue
    End Function

    ' Timer DN bit extraction
    Public Function GetTimerDN(baseOffset As Integer) As Boolean
        ' Repeats the same reconstruction, testing bit 29, mask 0x20000000; a top byte of 0xA0
        ' gives EN and DN True with TT False.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        Dim statusOffset As Integer = baseOffset + 0

        ' Read as individual bytes to avoid sign extension issues
        Dim byte0 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 0)
        Dim byte1 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 1)
        Dim byte2 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 2)
        Dim byte3 As Byte = plc_tag_get_uint8(_tagHandle, statusOffset + 3)

        Dim statusWord As UInteger = CUInt(byte0) Or (CUInt(byte1) << 8) Or (CUInt(byte2) << 16) Or (CUInt(byte3) << 24)

        ' DN is bit 29
        Dim dnValue As Boolean = (statusWord And &H20000000UL) <> 0

        RaiseEvent Debug($"Timer DN extraction: offset={statusOffset}, statusWord={statusWord:X8}, DN={dnValue}")
        Return dnValue
    End Function

    ' Typed data extraction methods
    Public Function GetInt32FromOffset(offset As Integer) As Integer
        ' Plain signed 32-bit read at a byte offset with no logging; it decodes the same bytes the
        ' same way as GetDINT.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return plc_tag_get_int32(_tagHandle, offset)
    End Function

    ''' <summary>
    ''' Signed 16-bit read of two bytes at offset, so bytes FF FF come back as -1.
    ''' </summary>
    Public Function GetInt16FromOffset(offset As Integer) As Short
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return plc_tag_get_int16(_tagHandle, offset)
    End Function

    ''' <summary>
    ''' Reads a 32-bit IEEE float at offset, with the same effect as GetREAL.
    ''' </summary>
    Public Function GetRealFromOffset(offset As Integer) As Single
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return plc_tag_get_float32(_tagHandle, offset)
    End Function

    Public Function GetBoolFromOffset(byteOffset As Integer, bitOffset As Integer) As Boolean
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Dim byteValue As Byte = plc_tag_get_uint8(_tagHandle, byteOffset)
        ' Bit 0 is the least significant bit of the byte: byte 0x08 with bitOffset 3 gives True,
        ' and with bitOffset 2 gives False. A bitOffset of 8 or more builds a mask that no bit of
        ' a Byte can match, so the result is False.
        Return (byteValue And (1 << bitOffset)) <> 0
    End Function

    ' OPTIMIZED: Fast DINT read (no extra logging)
    Public Function GetDINT(offset As Integer) As Integer
        ' Signed 32-bit read used by the structure readers below; after Dispose it throws
        ' ObjectDisposedException, which those readers wrap.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return plc_tag_get_int32(_tagHandle, offset)
    End Function

    ' OPTIMIZED: Fast REAL read
    Public Function GetREAL(offset As Integer) As Single
        ' Returns the raw IEEE float at offset with no range or NaN check.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return plc_tag_get_float32(_tagHandle, offset)
    End Function

    ' OPTIMIZED: Fast BOOL read
    Public Function GetBOOL(offset As Integer) As Boolean
        ' Treats the whole byte at offset as the BOOL, so any non-zero byte is True, not just bit
        ' 0. A call with only an offset binds to this overload, because Visual Basic prefers the
        ' candidate that needs no omitted optional arguments.
        If _disposed Then Throw New ObjectDisposedException("NativeTag")
        Return plc_tag_get_uint8(_tagHandle, offset) <> 0
    End Function
    ''' <summary>
    ''' Reached only when arrayIndex or tagName is passed. The three tests short-circuit from left
    ''' to right, so tagName is consulted only for a non-negative arrayIndex, and a Nothing tagName
    ''' then raises NullReferenceException from Contains.
    ''' </summary>
    Public Function GetBOOL(offset As Integer, Optional arrayIndex As Integer = -1, Optional tagName As String = "") As Boolean
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        ' Check if this is an array tag with sufficient index
        If arrayIndex >= 0 AndAlso tagName.Contains("[") AndAlso GetSize() >= offset + 4 Then
            ' Handle Rockwell array bit access
            Dim bitInDint As Integer = arrayIndex Mod 32
            ' The whole DINT at offset holds 32 packed bits. For example, arrayIndex 37 selects
            ' bit 37 Mod 32 = 5 (mask 0x20). A negative index, a tagName without "[", or a buffer
            ' holding just the element (one byte, as requested with elem_size=1) takes the byte path.
            Dim dintValue As UInteger = plc_tag_get_uint32(_tagHandle, offset)
            ' The 1UI literal keeps the shift unsigned, so bit 31 produces 0x80000000 as a
            ' UInteger mask rather than a negative Integer.
            Dim bitMask As UInteger = 1UI << bitInDint
            Return (dintValue And bitMask) <> 0
        Else
            ' Single boolean or non-array access
            Return plc_tag_get_uint8(_tagHandle, offset) <> 0
        End If
    End Function

    ''' <summary>
    ''' Reads Rockwell STRING with length validation
    ''' </summary>
    Public Function GetSTRING(offset As Integer) As String
        If _disposed Then Throw New ObjectDisposedException("NativeTag")


        ' The character count is read as a DINT at offset and the characters start four bytes
        ' later; for example, count 5 followed by 48 65 6C 6C 6F returns Hello.
        Dim length As Integer = plc_tag_get_int32(_tagHandle, offset)


        ' Validate length per Rockwell specs (max 82 characters for 86-byte STRING)
        If length < 0 OrElse length > 82 Then
            ' Any count outside 0 to 82 gives an empty string plus a Warning instead of an
            ' exception.
            RaiseEvent Warning($"Invalid STRING length: {length}")
            Return String.Empty
        End If

        ' A count of 0 passes the check and yields an empty string without a Warning.
        Dim result As New System.Text.StringBuilder(length)

        For i As Integer = 0 To length - 1
            Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + 4 + i)
            ' A zero byte ends the string early even when the count is larger. ChrW maps each byte
            ' straight to the same code point, so bytes 128 to 255 become Latin-1 characters.
            If b = 0 Then Exit For  ' Stop at null terminator
            result.Append(ChrW(b))
        Next

        Dim finalResult As String = result.ToString()

        Return finalResult
    End Function

    ''' <summary>
    ''' Reads a string trying several layouts and picks the longest result
    ''' </summary>
    Public Function GetStringValue(offset As Integer) As String
        ' Collects candidate strings from three layouts, keeps the longest, and uses
        ' GetStringValueAdvancedFallback only when none qualifies. Any exception escaping the
        ' probes is reported as a Warning and turned into an empty string.
        Try
            ' Every probe below, including the fallback, works from the given offset.
            Dim adjustedOffset As Integer = offset
            RaiseEvent Debug($"🔍 Reading string at offset {offset} (adjusted to {adjustedOffset})")

            ' AnalyzeStringStructure only builds text for the Debug event; its result plays no
            ' part in choosing the string.
            Dim structureInfo As String = AnalyzeStringStructure(adjustedOffset)
            RaiseEvent Debug($"Raw structure analysis: {structureInfo}")

            Dim candidates As New List(Of (String, String))

            ' The ControlLogix candidate only has to be non-empty, while the probes below must
            ' also be longer than five characters. So a string of three to five characters can win
            ' only through this layout.
            Dim controlLogixResult As String = TryControlLogixFormat(adjustedOffset)
            If Not String.IsNullOrEmpty(controlLogixResult) Then
                candidates.Add(("ControlLogix format", controlLogixResult))
            End If

            ' Tries a null-terminated read at each of the thirteen byte positions 0 through 12, so
            ' a shifted string also produces shorter tails. For example, Hello World at +4 also
            ' yields ello World at +5, and each is kept if it has more than five characters.
            For startOffset As Integer = 0 To 12
                Dim nullResult As String = TryNullTerminated(adjustedOffset + startOffset)
                If Not String.IsNullOrEmpty(nullResult) AndAlso nullResult.Length > 5 Then
                    candidates.Add(($"Null-terminated at +{startOffset}", nullResult))
                End If
            Next

            ' Length-prefixed probes run only at the DWORD steps 0, 4, 8 and 12. The probe at +0
            ' reads exactly what TryControlLogixFormat read, but it must also pass the over-five
            ' length filter.
            For startOffset As Integer = 0 To 12 Step 4
                Dim prefixedResult As String = TryLengthPrefixed(adjustedOffset + startOffset)
                If Not String.IsNullOrEmpty(prefixedResult) AndAlso prefixedResult.Length > 5 Then
                    candidates.Add(($"Length-prefixed at +{startOffset}", prefixedResult))
                End If
            Next

            For Each candidate As (String, String) In candidates
                RaiseEvent Debug($"Found string via {candidate.Item1}: '{candidate.Item2}'")
            Next

            If candidates.Count > 0 Then
                ' OrderByDescending is a stable sort, so on equal lengths the earliest added
                ' candidate wins. For a buffer of 0B 00 00 00 followed by Hello World and a zero
                ' byte, the ControlLogix probe, the +0 length-prefixed probe and the
                ' null-terminated probe at +4 all give the same 11-character string, and the
                ' ControlLogix entry is chosen.
                Dim best As (String, String) = candidates.OrderByDescending(Function(c) c.Item2.Length).First()
                RaiseEvent Debug($"✅ Selected best string: '{best.Item2}' (via {best.Item1})")
                ' Trim runs only after selection, so whitespace that counted toward the length
                ' comparison can still be removed from the returned value.
                Return best.Item2.Trim()
            End If

            ' Reached only when every probe came back empty or too short.
            Return GetStringValueAdvancedFallback(adjustedOffset)
        Catch ex As Exception
            RaiseEvent Warning($"String read exception: {ex.Message}")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' String analysis function to understand the raw structure
    ''' </summary>
    Private Function AnalyzeStringStructure(offset As Integer) As String
        ' Builds a single diagnostic line from four signed DWORDs at +0, +4, +8 and +12, followed
        ' by 32 bytes in hex. Each native read has its own Try, so one failing read shows as ERR
        ' or XX without hiding the rest.
        Try
            Dim analysis As New List(Of String)

            ' First, look at the first few DWORDs to understand the structure
            For i As Integer = 0 To 12 Step 4
                Try
                    Dim dwordValue As Integer = plc_tag_get_int32(_tagHandle, offset + i)
                    analysis.Add($"Int32[+{i}]={dwordValue}")
                Catch
                    analysis.Add($"Int32[+{i}]=ERR")
                End Try
            Next

            ' Show raw hex for the first 32 bytes of string data
            Dim hexBytes As New List(Of String)
            For i As Integer = 0 To 31
                Try
                    Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + i)
                    hexBytes.Add($"{b:X2}")
                Catch
                    hexBytes.Add("XX")
                End Try
            Next
            analysis.Add($"Hex: {String.Join(" ", hexBytes)}")

            Return String.Join("; ", analysis)

        Catch ex As Exception
            Return $"Analysis failed: {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Try standard ControlLogix STRING format: [4-byte length][up to 82 chars]
    ''' </summary>
    Private Function TryControlLogixFormat(offset As Integer) As String
        Try
            ' ControlLogix Rockwell STRING has 4-byte length prefix + characters
            Dim stringLength As Integer = plc_tag_get_int32(_tagHandle, offset)

            ' Accepts counts from 1 to 200, a wider range than GetSTRING's 0 to 82, and a zero
            ' count returns empty here. Fewer characters than the count may come back, because
            ' ReadBytesAsString stops at a zero byte and drops unprintable ones. The result must
            ' still pass IsReasonableString.
            If stringLength > 0 AndAlso stringLength <= 200 Then
                ' Try reading the string data after the length
                Dim result As String = ReadBytesAsString(offset + 4, stringLength)
                If IsReasonableString(result) Then
                    Return result
                End If
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Try reading null-terminated string
    ''' </summary>
    Private Function TryNullTerminated(offset As Integer) As String
        Try
            ' Unlike the length-prefixed probes, this result gets no IsReasonableString check;
            ' only GetStringValue's over-five length filter screens it.
            Return ReadBytesUntilNull(offset, 200)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Try reading with a length prefix
    ''' </summary>
    Private Function TryLengthPrefixed(offset As Integer) As String
        Try
            ' Uses the same logic as TryControlLogixFormat; GetStringValue calls it at +0, +4, +8
            ' and +12 from the given offset.
            Dim stringLength As Integer = plc_tag_get_int32(_tagHandle, offset)
            If stringLength > 0 AndAlso stringLength <= 200 Then
                Dim result As String = ReadBytesAsString(offset + 4, stringLength)
                If IsReasonableString(result) Then
                    Return result
                End If
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Read up to the specified number of bytes as ASCII string
    ''' </summary>
    Private Function ReadBytesAsString(offset As Integer, length As Integer) As String
        Try
            Dim resultBytes As New List(Of Byte)

            ' The upper bound Math.Min(length - 1, 199) caps the scan at 200 bytes. A length of 0
            ' or less gives an upper bound below 0, so the loop does not run and an empty string
            ' comes back.
            For i As Integer = 0 To Math.Min(length - 1, 199)
                Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + i)
                If b = 0 Then Exit For  ' Stop at null
                ' Only accept printable ASCII characters
                If b >= 32 AndAlso b <= 126 Then
                    ' Bytes outside 32 to 126, other than 10 and 13, are skipped without ending
                    ' the scan, so tabs and bytes above 126 simply vanish; for example, 41 09 42
                    ' gives AB.
                    resultBytes.Add(b)
                ElseIf b = 10 OrElse b = 13 Then  ' Allow newline/carriage return
                    resultBytes.Add(b)
                End If
            Next

            ' If every byte was skipped, an empty string is returned, which the callers treat as
            ' no candidate.
            If resultBytes.Count > 0 Then
                Return System.Text.Encoding.ASCII.GetString(resultBytes.ToArray())
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Read bytes until null terminator
    ''' </summary>
    Private Function ReadBytesUntilNull(offset As Integer, maxLength As Integer) As String
        Try
            Dim resultBytes As New List(Of Byte)

            ' Applies the same byte filter as ReadBytesAsString, but the scan ends only at a zero
            ' byte or after maxLength bytes; TryNullTerminated passes 200.
            For i As Integer = 0 To maxLength - 1
                Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + i)
                If b = 0 Then Exit For  ' Stop at null terminator

                ' Only accept printable ASCII characters
                If b >= 32 AndAlso b <= 126 Then
                    resultBytes.Add(b)
                ElseIf b = 10 OrElse b = 13 Then  ' Allow newline/carriage return
                    resultBytes.Add(b)
                End If
            Next

            If resultBytes.Count > 0 Then
                Return System.Text.Encoding.ASCII.GetString(resultBytes.ToArray())
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Validates if a string extraction result is reasonable
    ''' </summary>
    Private Function IsReasonableString(text As String) As Boolean
        ' Rejects anything shorter than three characters.
        If String.IsNullOrEmpty(text) OrElse text.Length < 3 Then Return False

        ' Check for reasonable ASCII content
        Dim printableCount As Integer = 0
        ' Counts letters, digits, punctuation and whitespace by .NET Unicode category, so symbols
        ' such as plus, dollar or equals do not count. For example, a+b+c scores 3 of 5, or 60
        ' percent, and is rejected, while a.b.c scores 100 percent.
        For Each c As Char In text
            If Char.IsLetterOrDigit(c) OrElse Char.IsPunctuation(c) OrElse Char.IsWhiteSpace(c) Then
                printableCount += 1
            End If
        Next

        ' At least 80% should be printable characters
        Return (printableCount / text.Length) >= 0.8
    End Function


    ''' <summary>
    ''' Simplified wrapper - kept for backward compatibility
    ''' </summary>
    Private Function ReadRawStringWithLengthDetection(offset As Integer) As String
        ' This method is now redundant since GetStringValue() handles everything
        ' Keeping it for safety in case other code references it
        Return GetStringValue(offset)
    End Function
    ''' <summary>
    ''' More lenient string reading that stops at reasonable boundaries
    ''' </summary>
    Private Function ReadNullTerminatedStringStrict(offset As Integer, maxLength As Integer) As String
        Try
            Dim resultBytes As New List(Of Byte)
            ' Counts non-printable bytes in a row; any printable byte or CR/LF resets it, and the
            ' third one in a row ends the scan. For example, Removed followed by 01 02 03 returns
            ' Removed, while Removed followed by 01 02 41 keeps going and appends A, because the
            ' dropped bytes number only two.
            Dim consecutiveNonPrintable As Integer = 0

            For i As Integer = 0 To maxLength - 1
                Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + i)

                ' Stop at proper null terminator
                If b = 0 Then
                    Exit For
                End If

                ' Accept printable ASCII characters
                If b >= 32 AndAlso b <= 126 Then
                    resultBytes.Add(b)
                    consecutiveNonPrintable = 0
                ElseIf b = 10 OrElse b = 13 Then  ' Allow CR/LF
                    resultBytes.Add(b)
                    consecutiveNonPrintable = 0
                Else
                    consecutiveNonPrintable += 1
                    ' Allow control characters up to 3 consecutive
                    If consecutiveNonPrintable >= 3 Then
                        ' Too many non-printable characters in a row
                        Exit For
                    End If
                End If
            Next

            ' Convert bytes to string
            If resultBytes.Count > 0 Then
                ' Every collected byte is 10, 13 or in 32 to 126, so ASCII decoding maps them one
                ' to one; Trim then removes leading and trailing spaces and CR/LF.
                Dim result As String = System.Text.Encoding.ASCII.GetString(resultBytes.ToArray())
                ' Trim any trailing whitespace/control characters
                Return result.Trim()
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '''<summary>
    ''' Diagnostic string reader with detailed analysis
    ''' </summary>
    Private Function GetStringValueAdvancedFallback(offset As Integer) As String
        ' Dumps 64 bytes for diagnosis, then returns text only when the literal Removed starts
        ' within the first 32 bytes. For any other content it returns an empty string.
        Try
            RaiseEvent Debug($"🔍 DETAILED String analysis for offset {offset}:")

            ' First, see exactly what's at this location
            Dim byteDetails As New List(Of String)
            Dim asciiChars As New List(Of String)

            ' Each byte read has its own Try, so the dump continues past a failing read and marks
            ' that byte XX in the hex row and ? in the ASCII row.
            For i As Integer = 0 To 63 ' Look at first 64 bytes
                Try
                    Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + i)
                    byteDetails.Add($"{b:X2}")
                    If b >= 32 AndAlso b <= 126 Then
                        asciiChars.Add(Chr(b).ToString())
                    Else
                        asciiChars.Add(".")
                    End If
                Catch
                    byteDetails.Add("XX")
                    asciiChars.Add("?")
                End Try
            Next

            ' The 64 collected entries are logged as two 32-byte rows, split with Take and Skip.
            RaiseEvent Debug($"Hex : {String.Join(" ", byteDetails.Take(32))}")
            RaiseEvent Debug($"ASCII: {String.Join("", asciiChars.Take(32))}")
            RaiseEvent Debug($"Hex+32: {String.Join(" ", byteDetails.Skip(32).Take(32))}")
            RaiseEvent Debug($"ASCII+32: {String.Join("", asciiChars.Skip(32).Take(32))}")

            ' Look for "Removed" pattern specifically
            Dim targetPattern As Byte() = System.Text.Encoding.ASCII.GetBytes("Removed")

            ' Compares the pattern byte by byte at each start position from 0 to 31, and leaves a
            ' position on its first mismatch or failed read.
            For searchOffset As Integer = 0 To 31
                Dim matches As Boolean = True

                For j As Integer = 0 To targetPattern.Length - 1
                    Try
                        Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + searchOffset + j)
                        If b <> targetPattern(j) Then
                            matches = False
                            Exit For
                        End If
                    Catch
                        matches = False
                        Exit For
                    End Try
                Next

                If matches Then
                    RaiseEvent Debug($"✅ Found 'Removed' at offset +{searchOffset}")

                    ' Try to read the full string from this position with strict validation
                    Dim stringResult As String = ReadNullTerminatedStringStrict(offset + searchOffset, 150)
                    ' An empty strict read lets the search move on to later start positions; the
                    ' first non-empty result is returned.
                    If Not String.IsNullOrEmpty(stringResult) Then
                        Return stringResult
                    End If
                End If
            Next

            Return ""
        Catch ex As Exception
            ' Unlike the Catch in GetStringValue, this path raises Error with the exception itself
            ' attached.
            RaiseEvent [Error]($"Enhanced string fallback failed: {ex.Message}", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Convert libplctag error codes to meaningful messages
    ''' </summary>
    Private Function GetErrorMessage(errorCode As Integer) As String
        ' Returns the constant's name for each listed libplctag status, so messages read like
        ' PLCTAG_ERR_TIMEOUT.
        Select Case errorCode
            Case LibPlcTagStatus.PLCTAG_ERR_ABORT : Return "PLCTAG_ERR_ABORT"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_CONFIG : Return "PLCTAG_ERR_BAD_CONFIG"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_CONNECTION : Return "PLCTAG_ERR_BAD_CONNECTION" ' Most common - PLC unreachable
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_DATA : Return "PLCTAG_ERR_BAD_DATA"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_DEVICE : Return "PLCTAG_ERR_BAD_DEVICE"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_GATEWAY : Return "PLCTAG_ERR_BAD_GATEWAY"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_PARAM : Return "PLCTAG_ERR_BAD_PARAM"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_REPLY : Return "PLCTAG_ERR_BAD_REPLY"
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_STATUS : Return "PLCTAG_ERR_BAD_STATUS"
            Case LibPlcTagStatus.PLCTAG_ERR_CLOSE : Return "PLCTAG_ERR_CLOSE"
            Case LibPlcTagStatus.PLCTAG_ERR_CREATE : Return "PLCTAG_ERR_CREATE"
            Case LibPlcTagStatus.PLCTAG_ERR_DUPLICATE : Return "PLCTAG_ERR_DUPLICATE"
            Case LibPlcTagStatus.PLCTAG_ERR_ENCODE : Return "PLCTAG_ERR_ENCODE"
            Case LibPlcTagStatus.PLCTAG_ERR_MUTEX_DESTROY : Return "PLCTAG_ERR_MUTEX_DESTROY"
            Case LibPlcTagStatus.PLCTAG_ERR_MUTEX_INIT : Return "PLCTAG_ERR_MUTEX_INIT"
            Case LibPlcTagStatus.PLCTAG_ERR_MUTEX_LOCK : Return "PLCTAG_ERR_MUTEX_LOCK"
            Case LibPlcTagStatus.PLCTAG_ERR_MUTEX_UNLOCK : Return "PLCTAG_ERR_MUTEX_UNLOCK"
            Case LibPlcTagStatus.PLCTAG_ERR_NOT_ALLOWED : Return "PLCTAG_ERR_NOT_ALLOWED"
            Case LibPlcTagStatus.PLCTAG_ERR_NOT_FOUND : Return "PLCTAG_ERR_NOT_FOUND"
            Case LibPlcTagStatus.PLCTAG_ERR_NOT_IMPLEMENTED : Return "PLCTAG_ERR_NOT_IMPLEMENTED"
            Case LibPlcTagStatus.PLCTAG_ERR_NO_DATA : Return "PLCTAG_ERR_NO_DATA"
            Case LibPlcTagStatus.PLCTAG_ERR_NO_MATCH : Return "PLCTAG_ERR_NO_MATCH"
            Case LibPlcTagStatus.PLCTAG_ERR_NO_MEM : Return "PLCTAG_ERR_NO_MEM"
            Case LibPlcTagStatus.PLCTAG_ERR_NO_RESOURCES : Return "PLCTAG_ERR_NO_RESOURCES"
            Case LibPlcTagStatus.PLCTAG_ERR_NULL_PTR : Return "PLCTAG_ERR_NULL_PTR"
            Case LibPlcTagStatus.PLCTAG_ERR_OPEN : Return "PLCTAG_ERR_OPEN"
            Case LibPlcTagStatus.PLCTAG_ERR_OUT_OF_BOUNDS : Return "PLCTAG_ERR_OUT_OF_BOUNDS"
            Case LibPlcTagStatus.PLCTAG_ERR_READ : Return "PLCTAG_ERR_READ"
            Case LibPlcTagStatus.PLCTAG_ERR_REMOTE_ERR : Return "PLCTAG_ERR_REMOTE_ERR"
            Case LibPlcTagStatus.PLCTAG_ERR_THREAD_CREATE : Return "PLCTAG_ERR_THREAD_CREATE"
            Case LibPlcTagStatus.PLCTAG_ERR_THREAD_JOIN : Return "PLCTAG_ERR_THREAD_JOIN"
            Case LibPlcTagStatus.PLCTAG_ERR_TIMEOUT : Return "PLCTAG_ERR_TIMEOUT"
            Case LibPlcTagStatus.PLCTAG_ERR_TOO_LARGE : Return "PLCTAG_ERR_TOO_LARGE"
            Case LibPlcTagStatus.PLCTAG_ERR_TOO_SMALL : Return "PLCTAG_ERR_TOO_SMALL"
            Case LibPlcTagStatus.PLCTAG_ERR_UNSUPPORTED : Return "PLCTAG_ERR_UNSUPPORTED"
            Case LibPlcTagStatus.PLCTAG_ERR_WINSOCK : Return "PLCTAG_ERR_WINSOCK"
            Case LibPlcTagStatus.PLCTAG_ERR_WRITE : Return "PLCTAG_ERR_WRITE"
            ' Any code that matches none of the listed constants falls through to this text, which
            ' carries the raw number.
            Case Else : Return $"Unknown error: {errorCode}"
        End Select
    End Function

    ' Data type extraction methods
    Public Function GetUInt8(offset As Integer) As Byte
        ' Any exception from the native call is rethrown as InvalidOperationException naming the
        ' offset, with the original as InnerException. The other unsigned, Int64 and Double
        ' getters below use the same wrapping.
        Try
            Return plc_tag_get_uint8(_tagHandle, offset)
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get UInt8 at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    Public Function GetUInt16(offset As Integer) As UShort
        Try
            Return plc_tag_get_uint16(_tagHandle, offset)
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get UInt16 at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    Public Function GetUInt32(offset As Integer) As UInteger
        Try
            Return plc_tag_get_uint32(_tagHandle, offset)
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get UInt32 at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Eight bytes at offset, returned as an unsigned 64-bit value.
    ''' </summary>
    Public Function GetUInt64(offset As Integer) As ULong
        Try
            Return plc_tag_get_uint64(_tagHandle, offset)
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get UInt64 at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    Public Function GetInt64FromOffset(offset As Integer) As Long
        Try
            Return plc_tag_get_int64(_tagHandle, offset)
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get Int64 at offset {offset}: {ex.Message}", ex)
        End Try
    End Function


    Public Function GetDouble(offset As Integer) As Double
        Try
            Return plc_tag_get_float64(_tagHandle, offset)
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get Double at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    ' Complex data type methods
    Public Function GetTimerStructure(offset As Integer) As Object
        ' PRE is at +4 and ACC at +8, and the flags come from bits 31-29 of the DINT at +0. It
        ' returns a boxed Dictionary(Of String, Object), and after Dispose the
        ' ObjectDisposedException from GetDINT arrives wrapped in InvalidOperationException.
        Try
            ' Timer structure: PRE (DINT), ACC (DINT), EN, TT, DN (BOOL)
            Dim timerData As New Dictionary(Of String, Object) From {
            {"PRE", GetDINT(offset + 4)},
            {"ACC", GetDINT(offset + 8)},
            {"EN", (GetDINT(offset) And &H80000000) <> 0},
            {"TT", (GetDINT(offset) And &H40000000) <> 0},
            {"DN", (GetDINT(offset) And &H20000000) <> 0}
        }
            ' Each flag calls GetDINT(offset) again. All three decode the same bytes of the local
            ' buffer, so they agree as long as no read happens in between.
            Return timerData
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get Timer structure at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    Public Function GetCounterStructure(offset As Integer) As Object
        ' Same +0, +4 and +8 layout, with CU, CD, DN, OV and UN from bits 31-27 of the DINT at +0.
        Try
            ' Counter structure: PRE (DINT), ACC (DINT), CU, CD, DN, OV, UN (BOOL)
            Dim counterData As New Dictionary(Of String, Object) From {
            {"PRE", GetDINT(offset + 4)},
            {"ACC", GetDINT(offset + 8)},
            {"CU", (GetDINT(offset) And &H80000000) <> 0},
            {"CD", (GetDINT(offset) And &H40000000) <> 0},
            {"DN", (GetDINT(offset) And &H20000000) <> 0},
            {"OV", (GetDINT(offset) And &H10000000) <> 0},
            {"UN", (GetDINT(offset) And &H8000000) <> 0}
        }
            ' For example, a DINT at offset of 0xA0000000 gives CU and DN True and CD, OV and UN
            ' False.
            Return counterData
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get Counter structure at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    Public Function GetControlStructure(offset As Integer) As Object
        ' LEN at +4, POS at +8, and eight flags from bits 31-24 of the DINT at +0.
        Try
            ' Control structure: LEN, POS (DINT), EN, EU, DN, EM, ER, UL, IN, FD (BOOL)
            Dim controlData As New Dictionary(Of String, Object) From {
            {"LEN", GetDINT(offset + 4)},
            {"POS", GetDINT(offset + 8)},
            {"EN", (GetDINT(offset) And &H80000000) <> 0},
            {"EU", (GetDINT(offset) And &H40000000) <> 0},
            {"DN", (GetDINT(offset) And &H20000000) <> 0},
            {"EM", (GetDINT(offset) And &H10000000) <> 0},
            {"ER", (GetDINT(offset) And &H8000000) <> 0},
            {"UL", (GetDINT(offset) And &H4000000) <> 0},
            {"IN", (GetDINT(offset) And &H2000000) <> 0},
            {"FD", (GetDINT(offset) And &H1000000) <> 0}
        }
            ' For example, 0x81000000 at offset sets only EN and FD; the lowest 24 bits of that
            ' DINT are not decoded.
            Return controlData
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get Control structure at offset {offset}: {ex.Message}", ex)
        End Try
    End Function

    ' Bytes method 
    Public Function GetBytes(offset As Integer, length As Integer) As Byte()
        Try
            ' Copies length bytes one at a time into a new array. A length of 0 declares an array
            ' with upper bound -1, which is empty, so the loop is skipped and an empty array is
            ' returned.
            Dim bytes(length - 1) As Byte
            For i As Integer = 0 To length - 1
                bytes(i) = plc_tag_get_uint8(_tagHandle, offset + i)
            Next
            Return bytes
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to get bytes at offset {offset}, length {length}: {ex.Message}", ex)
        End Try
    End Function

    ' Set methods for all data types
    Public Sub SetUInt8(offset As Integer, value As Byte)
        Try
            Dim result = plc_tag_set_uint8(_tagHandle, offset, value)
            ' The libplctag setters change only the local buffer. A non-zero status is thrown
            ' inside the Try, so the Catch wraps it once more, and the caller receives an
            ' InvalidOperationException whose inner exception carries the error code.
            If result <> 0 Then
                Throw New InvalidOperationException($"Failed to set UInt8 at offset {offset}: error code {result}")
            End If
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to set UInt8 at offset {offset}: {ex.Message}", ex)
        End Try
    End Sub

    Public Sub SetUInt16(offset As Integer, value As UShort)
        Try
            ' Same failure path as SetUInt8: a non-zero status is wrapped twice before it reaches
            ' the caller.
            Dim result = plc_tag_set_uint16(_tagHandle, offset, value)
            If result <> 0 Then
                Throw New InvalidOperationException($"Failed to set UInt16 at offset {offset}: error code {result}")
            End If
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to set UInt16 at offset {offset}: {ex.Message}", ex)
        End Try
    End Sub

    Public Sub SetUInt32(offset As Integer, value As UInteger)
        Try
            Dim result = plc_tag_set_uint32(_tagHandle, offset, value)
            If result <> 0 Then
                Throw New InvalidOperationException($"Failed to set UInt32 at offset {offset}: error code {result}")
            End If
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to set UInt32 at offset {offset}: {ex.Message}", ex)
        End Try
    End Sub

    Public Sub SetUInt64(offset As Integer, value As ULong)
        Try
            ' Writes eight bytes at offset into the local buffer, with the same double-wrapped
            ' failure path.
            Dim result = plc_tag_set_uint64(_tagHandle, offset, value)
            If result <> 0 Then
                Throw New InvalidOperationException($"Failed to set UInt64 at offset {offset}: error code {result}")
            End If
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to set UInt64 at offset {offset}: {ex.Message}", ex)
        End Try
    End Sub

    Public Sub SetInt64(offset As Integer, value As Long)
        Try
            Dim result = plc_tag_set_int64(_tagHandle, offset, value)
            If result <> 0 Then
                Throw New InvalidOperationException($"Failed to set Int64 at offset {offset}: error code {result}")
            End If
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to set Int64 at offset {offset}: {ex.Message}", ex)
        End Try
    End Sub

    Public Sub SetDouble(offset As Integer, value As Double)
        Try
            Dim result = plc_tag_set_float64(_tagHandle, offset, value)
            If result <> 0 Then
                Throw New InvalidOperationException($"Failed to set Double at offset {offset}: error code {result}")
            End If
        Catch ex As Exception
            Throw New InvalidOperationException($"Failed to set Double at offset {offset}: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Micro800-specific STRING reader - reads as STRING without MOV_STRING conversion
    ''' Micro800 native STRING: [1-byte length][chars][null terminator]
    ''' </summary>
    Public Function GetMicro800STRING(offset As Integer) As String
        If _disposed Then Throw New ObjectDisposedException("NativeTag")

        ' Here the layout is one length byte at offset followed by the characters, unlike the
        ' four-byte count in GetSTRING; for example, 05 48 65 6C 6C 6F returns Hello.
        Dim bufferSize As Integer = plc_tag_get_size(_tagHandle)
        Dim lengthByte As Integer = plc_tag_get_uint8(_tagHandle, offset)

        ' Debug: show raw buffer
        Dim debugMsg As New System.Text.StringBuilder($"Micro800 STRING read: bufferSize={bufferSize}, length byte={lengthByte}, raw=")
        ' The dump starts at buffer index 0, not at offset, and shows at most 16 bytes; a size of
        ' 0 or less shows none.
        For i As Integer = 0 To Math.Min(bufferSize - 1, 15)
            debugMsg.Append($"{plc_tag_get_uint8(_tagHandle, i):X2} ")
        Next
        RaiseEvent Debug(debugMsg.ToString())

        ' Validate length
        If lengthByte < 0 OrElse lengthByte > 80 Then
            ' Counts from 81 to 255 give an empty string plus a Warning.
            RaiseEvent Warning($"Invalid Micro800 STRING length: {lengthByte}, bufferSize={bufferSize}")
            Return String.Empty
        End If

        ' Validate buffer has enough space for the string
        If bufferSize < lengthByte + 1 Then
            ' Requires room for the length byte and every counted character, measured from the
            ' start of the buffer; for a count of 5 the buffer needs at least 6 bytes.
            RaiseEvent Warning($"Buffer too small: need {lengthByte + 1}, got {bufferSize}")
            Return String.Empty
        End If

        Dim result As New System.Text.StringBuilder(lengthByte)

        ' Read characters (skip first length byte)
        For i As Integer = 0 To lengthByte - 1
            ' Characters start one byte past the length byte. ChrW maps each byte directly, and a
            ' zero byte ends the string before the count is reached.
            Dim b As Byte = plc_tag_get_uint8(_tagHandle, offset + 1 + i)
            If b = 0 Then Exit For  ' Stop at null terminator
            result.Append(ChrW(b))
        Next

        RaiseEvent Debug($"Micro800 STRING result: '{result.ToString()}'")
        Return result.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Destroys the native handle and raises Debug. Repeat calls do nothing, and after disposal
        ' the guarded readers throw ObjectDisposedException.
        If Not _disposed Then
            If _tagHandle >= 0 Then
                plc_tag_destroy(_tagHandle)
                RaiseEvent Debug($"Destroyed native tag handle: {_tagHandle}")
            End If
            ' Set even when the handle branch is skipped, so the body of Dispose runs only once.
            _disposed = True
        End If
    End Sub

    ' Properties
    Public ReadOnly Property Status As Integer
        Get
            ' Holds -1 until a read has run, and after that the last raw read status, where 0
            ' means success.
            Return _lastStatus
        End Get
    End Property
    Public ReadOnly Property Handle As Integer
        Get
            ' The raw libplctag handle; after Dispose it still returns the same number, which no
            ' longer refers to a live tag.
            Return _tagHandle
        End Get
    End Property

    ' Events
    Public Event Info(message As String)
    ''' <summary>
    ''' Carries the offset and value traces from the timer, string and Micro800 readers, and the
    ''' message from Dispose.
    ''' </summary>
    Public Event Debug(message As String)
    ''' <summary>
    ''' Raised for failed reads and rejected string lengths, which come back as return values
    ''' instead of exceptions.
    ''' </summary>
    Public Event Warning(message As String)
    ''' <summary>
    ''' Raised by the first two constructors before they throw, and by the string fallback with its
    ''' exception attached.
    ''' </summary>
    Public Event [Error](message As String, ex As Exception)


End Class
