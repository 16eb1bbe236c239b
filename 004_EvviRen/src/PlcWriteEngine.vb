Imports System.Text
Imports System.Threading

Public Class PlcWriteEngine
    Implements IDisposable

    ' ═══════════════════════════════════════════════════════════════════
    ' EVENTS
    ' ═══════════════════════════════════════════════════════════════════

    Public Event Info(message As String)
    Public Event Warning(message As String)
    Public Event [Error](message As String, ex As Exception)
    Public Event Debug(message As String)
    Public Event WriteCompleted(result As WriteResult)
    Public Event WriteWithConfirmationCompleted(result As WriteWithConfirmationResult)
    Public Event BulkWriteCompleted(results As List(Of WriteResult))

    ' ═══════════════════════════════════════════════════════════════════
    ' INSTANCE FIELDS
    ' ═══════════════════════════════════════════════════════════════════

    Private ReadOnly _config As PlcConnectionConfig     ' Connection configuration
    Private ReadOnly _sharedChannel As PlcChannel       ' PlcChannel instance (shared connection)
    Private _disposed As Boolean = False

    ' Write timeout settings
    Private ReadOnly _defaultWriteTimeout As Integer = 2000              ' 2 second default write timeout  
    ''' <summary>
    ''' Both timeouts apply per attempt. Callers pass 0 or less to use these defaults.
    ''' </summary>
    Private ReadOnly _defaultConfirmationTimeout As Integer = 5000       ' 5 second default confirmation timeout

    ' Retry settings
    Private ReadOnly _maxRetries As Integer = 3
    ''' <summary>
    ''' _maxRetries is the total number of write attempts, not retries after the first.
    ''' _retryDelayMs is fixed in WriteWithOptimizedRetry and multiplied by the attempt number in
    ''' WriteWithRetry.
    ''' </summary>
    Private ReadOnly _retryDelayMs As Integer = 100

    ' ═══════════════════════════════════════════════════════════════════
    ' INSTANCE CONSTRUCTOR
    ' ═══════════════════════════════════════════════════════════════════

    Public Sub New(config As PlcConnectionConfig)
        _config = config
        RaiseEvent Info($"Created PlcWriteEngine for {_config.IpAddress}")
    End Sub

    ''' <summary>
    ''' With no channel, or with the one-argument constructor, every write takes the dedicated path.
    ''' </summary>
    Public Sub New(config As PlcConnectionConfig, Optional sharedChannel As PlcChannel = Nothing)
        _config = config
        _sharedChannel = sharedChannel
        RaiseEvent Info($"Created PlcWriteEngine for {_config.IpAddress} with " &
                        If(_sharedChannel IsNot Nothing, "SHARED connection", "dedicated connection"))
    End Sub

    '<summary>
    'Generate the DWORD tag name for atomic BOOL array writes
    'tagname[index] maps to the DWORD that holds the bit
    '</summary>
    Private Function GetDwordIndexedBoolArrayTagName(tagName As String, arrayIndex As Integer) As String
        ' Compute which DWORD contains this BOOL
        Dim dwordIndex As Integer = arrayIndex \ 32

        ' Keep the base tag name and replace the index
        Dim basePos = tagName.IndexOf("[")
        ' A name without a bracket is returned unchanged.
        If basePos < 0 Then Return tagName ' No array notation found

        ' Everything from the first '[' on is replaced, e.g. "Flags[37]" gives 37 \ 32 = 1 and
        ' becomes "Flags[1]".
        Dim baseTagName = tagName.Substring(0, basePos)
        Return $"{baseTagName}[{dwordIndex}]"
    End Function

    ' ═══════════════════════════════════════════════════════════════════
    ' Build Write Tag String
    ' -- BuildWriteTagString replaced with TagStringBuilder.BuildWriteTagString() --
    ' ═══════════════════════════════════════════════════════════════════

    ' ═══════════════════════════════════════════════════════════════════
    ' VALUE-SPECIFIC METHODS
    ' ═══════════════════════════════════════════════════════════════════

    Private Function BuildBoolArrayElementTagString(tagName As String) As String
        Dim tagStringBuilder As New StringBuilder
        tagStringBuilder.Append(_config.TagStringPrefix)

        ' Add write-optimized parameters for overload arrays
        tagStringBuilder.Append("&elem_size=1")     ' Single BOOL element (1 byte)
        tagStringBuilder.Append("&elem_count=1")    ' Write one element                        
        tagStringBuilder.AppendFormat("&name={0}", tagName)
        Return tagStringBuilder.ToString()
    End Function

    ' ════════════════════════════════════════════════════════════════════
    ' Tag Discovery - Usually exact match is not necessary for discovery
    ' - may need to remove array indexes first
    ' ════════════════════════════════════════════════════════════════════

    '<summary>
    'Return True when tagName is an array-element reference only:
    '   e.g. "Tag_BOOL_Array[55]"    ' True
    '        "Program:Main.Tag[2,3]" ' True
    'Return False for elements that have anything appended, 
    'or are not element references at all:
    '   e.g. "Tag_BOOL_Array[55].Member"  ' False
    '        "Program:Main.Tag[2] .Member" ' False
    '        "Program:Main.Tag"            ' False (no element)
    '</summary>    
    Private Shared Function IsPureArrayElementTag(tagName As String) As Boolean
        If String.IsNullOrWhiteSpace(tagName) Then Return False

        ' 1) find the first '['
        Dim idx As Integer = tagName.IndexOf("["c)
        If idx < 0 Then Return False

        ' 2) find its matching ']' (no nested brackets expected)
        Dim close As Integer = tagName.IndexOf("]"c, idx + 1)
        ' Only a '.' after the first ']' disqualifies the name. Dots before the bracket, as in
        ' "Program:Main.Tag[2]", are allowed.
        If close < 0 Then Return False

        ' 3) we now know we have "something[dimensions]".  
        '    Now look for any '.' after that ']'.  If none, it's a pure element.
        Return (tagName.IndexOf("."c, close + 1) = -1)
    End Function

    '<summary>
    'Set a value in the tag buffer according to its data type
    '</summary>
    Private Function SetValueInTag(nativeTag As NativeTag, value As Object, dataType As PlcDataType, tagName As String) As Boolean
        Try
            ' Convert.To* throws OverflowException when the value does not fit, e.g. 300 for SINT,
            ' and the Catch turns that into False. A libplctag status of 0 means success.
            Select Case dataType
                Case PlcDataType.BOOL
                    ' BOOL is written as a single byte, 1 or 0, at offset 0.
                    Return LibPlcTagMethods.plc_tag_set_uint8(nativeTag.Handle, 0, CByte(If(CBool(value), 1, 0))) = 0
                Case PlcDataType.SINT
                    Return LibPlcTagMethods.plc_tag_set_int8(nativeTag.Handle, 0, Convert.ToSByte(value)) = 0
                Case PlcDataType.INT
                    Return LibPlcTagMethods.plc_tag_set_int16(nativeTag.Handle, 0, Convert.ToInt16(value)) = 0
                Case PlcDataType.DINT
                    Return LibPlcTagMethods.plc_tag_set_int32(nativeTag.Handle, 0, Convert.ToInt32(value)) = 0
                Case PlcDataType.LINT
                    Return LibPlcTagMethods.plc_tag_set_int64(nativeTag.Handle, 0, Convert.ToInt64(value)) = 0
                Case PlcDataType.USINT, PlcDataType.Byte_Type
                    Return LibPlcTagMethods.plc_tag_set_uint8(nativeTag.Handle, 0, Convert.ToByte(value)) = 0
                Case PlcDataType.UINT, PlcDataType.WORD
                    Return LibPlcTagMethods.plc_tag_set_uint16(nativeTag.Handle, 0, Convert.ToUInt16(value)) = 0
                Case PlcDataType.UDINT, PlcDataType.DWORD
                    Return LibPlcTagMethods.plc_tag_set_uint32(nativeTag.Handle, 0, Convert.ToUInt32(value)) = 0
                Case PlcDataType.ULINT, PlcDataType.LWORD
                    Return LibPlcTagMethods.plc_tag_set_uint64(nativeTag.Handle, 0, Convert.ToUInt64(value)) = 0
                Case PlcDataType.REAL
                    Return LibPlcTagMethods.plc_tag_set_float32(nativeTag.Handle, 0, Convert.ToSingle(value)) = 0
                Case PlcDataType.LREAL
                    Return LibPlcTagMethods.plc_tag_set_float64(nativeTag.Handle, 0, Convert.ToDouble(value)) = 0
                Case PlcDataType.STR
                    Return SetStringValue(nativeTag, Convert.ToString(value))
                Case Else
                    RaiseEvent Warning($"Unsupported data type for writing: {dataType}")
                    Return False
            End Select
        Catch ex As Exception
            RaiseEvent [Error]($"Error setting value in tag {tagName}: {ex.Message}", ex)
            Return False
        End Try
    End Function

    '<summary>
    'Extract the first array index from a tag name, or 0 if none
    '</summary>
    Private Function ExtractArrayIndex(tagName As String) As Integer
        If String.IsNullOrWhiteSpace(tagName) Then Return 0

        If tagName.Contains("[") Then
            Dim startPos As Integer = tagName.IndexOf("[") + 1
            Dim endPos As Integer = tagName.IndexOf("]")
            Dim index As Integer
            ' Only the text between the first '[' and the first ']' is parsed. A multi-dimension
            ' index such as "2,3", a non-number, or a name without brackets all give 0.
            If startPos > 0 AndAlso endPos > startPos AndAlso Integer.TryParse(tagName.Substring(startPos, endPos - startPos), index) Then
                Return index
            End If
        End If

        Return 0
    End Function

    '<summary>
    'Set a string value in the tag buffer for the specific PLC style
    '</summary>
    Private Function SetStringValue(nativeTag As NativeTag, value As String) As Boolean
        Try
            If _config.ProcessorType = ProcessorType.MICRO800 Then
                Return SetMicro800StringValue(nativeTag, value)
            Else
                Return SetControlLogixStringValue(nativeTag, value)
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error setting string value: {ex.Message}", ex)
            Return False
        End Try

    End Function

    '<summary>
    'Set ControlLogix STRING value (DINT length + 82 bytes data)
    '</summary>
    Private Function SetControlLogixStringValue(nativeTag As NativeTag, value As String) As Boolean
        Try

            ' LEN is a DINT at offset 0 and characters start at offset 4. "ABC" writes LEN = 3,
            ' bytes 4 to 6, and a zero at byte 7. Text past 82 characters is dropped.
            Dim MAX_DATA_SIZE As Integer = 82

            ' Set LEN = string length (clamped to max data size)
            Dim actualLength As Integer = Math.Min(value.Length, MAX_DATA_SIZE)
            Dim setLenResult As Integer = LibPlcTagMethods.plc_tag_set_int32(nativeTag.Handle, 0, actualLength)

            If setLenResult <> 0 Then Return False

            ' Set string data in DATA array (4-byte LEN + string data)
            For i As Integer = 0 To actualLength - 1
                ' Only the low byte of each character is kept, as in the Micro800 path.
                Dim charValue = CByte(AscW(value(i)) And &HFF)
                Dim result As Integer = LibPlcTagMethods.plc_tag_set_uint8(nativeTag.Handle, 4 + i, charValue)
                If result <> 0 Then Return False
            Next


            ' Zero the byte after the string data
            If actualLength < MAX_DATA_SIZE Then
                ' Skipped when the text fills all 82 bytes, since offset 4 + 82 lies past the data
                ' area.
                LibPlcTagMethods.plc_tag_set_uint8(nativeTag.Handle, 4 + actualLength, 0)
            End If

            Return True

        Catch ex As Exception
            RaiseEvent [Error]($"Error setting ControlLogix string value: {ex.Message}", ex)
            Return False
        End Try
    End Function

    '<summary>
    'Set an Micro800 string value in the tag buffer.
    '</summary>
    Private Function SetMicro800StringValue(nativeTag As NativeTag, value As String) As Boolean

        Return True

    End Function

    '<summary>
    'Get a value from a read tag for comparison purposes
    '</summary>
    Private Function GetValueFromReadTag(nativeTag As NativeTag, dataType As PlcDataType) As Object


        ' The boxed type follows each getter, e.g. SByte for SINT. That type matters for the
        ' Object.Equals fallback in ValuesAreEqual.
        Select Case dataType
            Case PlcDataType.BOOL
                Return nativeTag.GetBOOL(0)
            Case PlcDataType.SINT
                Return Convert.ToSByte(LibPlcTagMethods.plc_tag_get_int8(nativeTag.Handle, 0))
            Case PlcDataType.INT
                Return nativeTag.GetInt16FromOffset(0)
            Case PlcDataType.DINT
                Return nativeTag.GetDINT(0)      ' Native word Order (DCBA)
            Case PlcDataType.LINT
                Return LibPlcTagMethods.plc_tag_get_int64(nativeTag.Handle, 0)
            Case PlcDataType.USINT, PlcDataType.Byte_Type
                Return LibPlcTagMethods.plc_tag_get_uint8(nativeTag.Handle, 0)
            Case PlcDataType.UINT, PlcDataType.WORD
                Return LibPlcTagMethods.plc_tag_get_uint16(nativeTag.Handle, 0)
            Case PlcDataType.UDINT, PlcDataType.DWORD
                Return LibPlcTagMethods.plc_tag_get_uint32(nativeTag.Handle, 0)
            Case PlcDataType.ULINT, PlcDataType.LWORD
                Return LibPlcTagMethods.plc_tag_get_uint64(nativeTag.Handle, 0)
            Case PlcDataType.REAL
                Return nativeTag.GetREAL(0)
            Case PlcDataType.LREAL
                Return LibPlcTagMethods.plc_tag_get_float64(nativeTag.Handle, 0)
            Case PlcDataType.STR
                ' STRING requires special handling per PLC type
                If _config.ProcessorType = ProcessorType.MICRO800 Then
                    Return nativeTag.GetMicro800STRING(0)
                Else
                    Return nativeTag.GetSTRING(0)
                End If
            Case Else
                ' Types not listed above are read as a DINT at offset 0.
                Return nativeTag.GetDINT(0)
        End Select
    End Function

    '<summary>
    'Check if two values are equal (with type-safe comparison)
    '</summary>
    Private Function ValuesAreEqual(expected As Object, actual As Object, dataType As PlcDataType) As Boolean

        ' The Catch covers conversion failures and a Nothing expected value; both give False.
        Try
            Select Case dataType
                Case PlcDataType.BOOL
                    Return Convert.ToBoolean(expected) = Convert.ToBoolean(actual)
                ' SINT, INT and DINT all widen to Int32 before comparing, so an expected Long 5
                ' matches a read 5. A value outside Int32 range throws, and the Catch returns
                ' False.
                Case PlcDataType.SINT, PlcDataType.INT, PlcDataType.DINT
                    Return Convert.ToInt32(expected) = Convert.ToInt32(actual)
                ' The tolerance is absolute: 1.00005 matches 1.0. Near 1e7 single-precision steps
                ' are 1 apart, so only exact values match there.
                Case PlcDataType.REAL
                    ' Handle floating point comparison with small epsilon tolerance
                    Return Math.Abs(Convert.ToSingle(expected) - Convert.ToSingle(actual)) < 0.0001
                Case PlcDataType.STR
                    ' Ordinal comparison, so case and every character must match. The ControlLogix
                    ' write keeps at most 82 characters and the Micro800 write at most 80, so
                    ' longer text is compared against a shorter read value.
                    Return Convert.ToString(expected).Equals(Convert.ToString(actual), StringComparison.Ordinal)
                Case Else
                    ' Object.Equals on boxed values also requires the same runtime type. An
                    ' Integer 5 never equals a read value of another numeric type, so for these
                    ' data types the caller must pass the value already in the type that
                    ' GetValueFromReadTag returns. LREAL is compared exactly here, unlike REAL.
                    Return expected.Equals(actual)
            End Select
        Catch
            Return False
        End Try

    End Function

    '<summary>
    'Generate meaningful error message for write failures
    '</summary>
    Private Function GetErrorMessage(errorCode As Integer) As String
        ' Only these five codes are named; any other code comes back as "Error code: n".
        Select Case errorCode
            Case LibPlcTagStatus.PLCTAG_ERR_ABORT
                Return "PLCTAG_ERR_ABORT"

            Case LibPlcTagStatus.PLCTAG_ERR_BAD_CONFIG
                Return "PLCTAG_ERR_BAD_CONFIG"

            Case LibPlcTagStatus.PLCTAG_ERR_BAD_CONNECTION
                Return "PLCTAG_ERR_BAD_CONNECTION"

            Case LibPlcTagStatus.PLCTAG_ERR_BAD_DATA
                Return "PLCTAG_ERR_BAD_DATA"

            Case LibPlcTagStatus.PLCTAG_ERR_WRITE
                Return "PLCTAG_ERR_WRITE"

        End Select
        Return $"Error code: {errorCode}"

    End Function

    ' ═══════════════════════════════════════════════════════════════════
    ' DISPOSE PATTERN IMPLEMENTATION
    ' ═══════════════════════════════════════════════════════════════════

    Public Sub Dispose() Implements IDisposable.Dispose

        ' Only sets the flag that public methods check on entry. The shared channel is not
        ' disposed here, and native tags are disposed by each call.
        If _disposed Then Return
        _disposed = True

        RaiseEvent Info("Disposed PlcWriteEngine")

    End Sub


    ''' <summary>
    ''' Success and ValuesMatch are set True together, only on a match. ReadValue may hold a value
    ''' that did not match.
    ''' </summary>
    Private Class ConfirmationResult
        Public Property Success As Boolean = False
        Public Property ValuesMatch As Boolean = False
        Public Property ReadValue As Object = Nothing
        Public Property ErrorMessage As String = ""
        Public Property Attempts As Integer = 0
    End Class


#Region "Write tag"

    ''' <summary>
    ''' A timeoutMs of zero or less means the 2000 ms default. The timeout applies to each write
    ''' attempt, not to the whole call.
    ''' </summary>
    Public Async Function WriteTag(tagName As String, value As Object, dataType As PlcDataType, Optional timeoutMs As Integer = 0) As Task(Of WriteResult)

        If _disposed Then Throw New ObjectDisposedException("PlcWriteEngine")

        ' Use default timeout if not specified
        Dim effectiveTimeout As Integer = If(timeoutMs <= 0, _defaultWriteTimeout, timeoutMs)

        ' Create result object
        Dim result As New WriteResult(tagName, value, dataType)

        ' The shared path is taken only when a channel was given and reports connected. The
        ' channel itself is not passed on: the two paths differ in retry handling, where the
        ' shared path retries quietly with a fixed delay and the dedicated path logs each failure
        ' with linear backoff.
        Try
            ' Step 1: Delegate to shared connection or dedicated connection implementation
            ' based on whether the shared channel is connected.

            If _sharedChannel IsNot Nothing AndAlso _sharedChannel.IsConnected Then
                result = Await WriteUsingSharedConnection(tagName, value, dataType, effectiveTimeout)
            Else
                result = Await WriteUsingDedicatedConnection(tagName, value, dataType, effectiveTimeout)
            End If

        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = ex.Message
            RaiseEvent [Error]($"Exception writing to tag {tagName}: {ex.Message}", ex)
        End Try

        RaiseEvent WriteCompleted(result)
        Return result

    End Function

#End Region

#Region "Write With Shared Connection"

    Private Async Function WriteUsingSharedConnection(tagName As String, value As Object, dataType As PlcDataType, timeoutMs As Integer) As Task(Of WriteResult)

        Dim result As New WriteResult(tagName, value, dataType)

        Try
            ' Step 1: Try special boolean write, or string handling first, no native tag processing
            ' ----------------------------------------------------------------------------------------
            If dataType = PlcDataType.BOOL AndAlso IsPureArrayElementTag(tagName) AndAlso _config.ProcessorType <> ProcessorType.MICRO800 Then
                ' BOOL array elements skip SetValueInTag and go through a read-modify-write of the
                ' DWORD that holds them. This check comes before the generic path, whose BOOL case
                ' sets only byte 0 of the buffer.
                Return Await WriteBoolArrayElement(tagName, CBool(value), timeoutMs)

            ElseIf _config.ProcessorType = ProcessorType.MICRO800 AndAlso dataType = PlcDataType.STR Then
                ' Micro800 strings use their own byte layout and tag string, so they skip the
                ' generic path. Convert.ToString turns Nothing into an empty string.
                Dim success = Await WriteMicro800StringSplit(tagName, Convert.ToString(value), timeoutMs)
                result.Success = success
                result.WriteDurationMs = (DateTime.UtcNow - result.Timestamp).TotalMilliseconds

                If Not success Then
                    result.ErrorMessage = "Micro800 STRING split write failed"
                End If

                ' A string is a single write command and the success/failure checked only ONCE
                Return result
            End If

            ' Step 2: For object CLX writes and all other Micro8 string writes:
            ' Build optimized WRITE tag string for the generic type
            '--------------------------------------------------------------------
            Dim tagString As String = TagStringBuilder.BuildWriteTagString(_config, tagName, dataType)
            Dim nativeTag As NativeTag = New NativeTag(tagString)

            Try
                ' Step 4: Set the value in the tag buffer (synchronous, fast, no native tag processing)
                If Not SetValueInTag(nativeTag, value, dataType, tagName) Then
                    result.Success = False
                    result.ErrorMessage = "Failed to set value in tag buffer"

                    ' A single tag read/write operation so the success/failure is checked only ONCE
                    Return result
                End If

                ' Step 5: Async Write operation
                Dim success As Boolean
                success = Await WriteWithOptimizedRetry(nativeTag, timeoutMs, tagName)
                result.Success = success
                result.WriteDurationMs = (DateTime.UtcNow - result.Timestamp).TotalMilliseconds

                If Not success Then
                    result.ErrorMessage = $"Shared write failed after {_maxRetries} retries"
                    RaiseEvent Warning($"Shared write failed for tag {tagName}")
                End If

            Finally
                ' Step 6: DISPOSE - Immediate cleanup to prevent memory leaks
                If nativeTag IsNot Nothing Then
                    nativeTag.Dispose()
                End If
            End Try

        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = ex.Message
            RaiseEvent [Error]($"Shared connection write exception: {ex.Message}", ex)
        End Try

        ' Single point - exit
        Return result

    End Function

#End Region

#Region "Write BOOL Array Element"

    'Handle BOOL array element write
    Private Async Function WriteBoolArrayElement(tagName As String, value As Boolean, timeoutMs As Integer) As Task(Of WriteResult)
        Dim result As New WriteResult(tagName, value, PlcDataType.BOOL)
        Dim nativeTag As NativeTag = Nothing

        Try
            ' Example: "Flags[37]" gives DWORD 37 \ 32 = 1 and bit 37 Mod 32 = 5.
            Dim arrayIndex As Integer = ExtractArrayIndex(tagName)
            Dim dwordIndex As Integer = arrayIndex \ 32
            Dim bitInDword As Integer = arrayIndex Mod 32

            ' Use proper method to create DWORD tag name
            Dim dwordTagName As String = GetDwordIndexedBoolArrayTagName(tagName, arrayIndex)

            ' Write tag string built by TagStringBuilder
            Dim tagString As String = TagStringBuilder.BuildWriteTagString(_config, dwordTagName, PlcDataType.BOOL)
            nativeTag = New NativeTag(tagString)

            Try
                ' ATOMIC DWORD WRITE: Read-modify-write operation

                ' STEP 1: Read current DWORD value
                Dim readResult As Integer

                ' Read from PLC
                readResult = LibPlcTagMethods.plc_tag_read(nativeTag.Handle, timeoutMs)
                ' The read must come before set_bit so the buffer holds the controller's current
                ' values for the other bits in the DWORD; the write then sends the whole DWORD
                ' back.
                If readResult <> 0 Then
                    ' Return write result object 
                    result.Success = False
                    result.ErrorMessage = $"Failed to read current DWORD value: error {readResult}"
                    RaiseEvent Warning($"BOOL array read failed for {dwordTagName}: error {readResult}")

                    Return result
                End If

                ' STEP 2: Bit transformation - Set the bit of the returned tag in local PLC memory
                ' Convert boolean value to integer (0 or 1) for plc_tag_set_bit
                Dim boolAsInt As Integer = If(value, 1, 0) 'Convert the incoming boolean state to a 32-bit int (0 or 1)
                Dim setBitResult As Integer = LibPlcTagMethods.plc_tag_set_bit(nativeTag.Handle, bitInDword, boolAsInt)
                If setBitResult <> 0 Then
                    result.Success = False
                    result.ErrorMessage = $"Failed to set bit: error {setBitResult}"
                    RaiseEvent Warning($"plc_tag_set_bit failed for {tagName}: error {setBitResult}")

                    Return result
                End If

                Dim modifiedDword As UInt32 = LibPlcTagMethods.plc_tag_get_uint32(nativeTag.Handle, 0)

                ' STEP 3: Write modified DWORD back - Write tag still in local PLC memory
                Dim success As Boolean = Await WriteWithOptimizedRetry(nativeTag, timeoutMs, tagName)
                result.Success = success

                ' Set results for success or failure
                result.WriteDurationMs = (DateTime.UtcNow - result.Timestamp).TotalMilliseconds
                If Not success Then
                    result.ErrorMessage = $"BOOL array write failed after {_maxRetries} retries"
                    RaiseEvent Warning($"BOOL array write failed for tag {tagName}")
                End If
            Finally
                ' Dispose native tags
                If nativeTag IsNot Nothing Then
                    nativeTag.Dispose()
                End If
            End Try

        Catch ex As Exception
            'Nothing more for processing in this method
            result.Success = False
            result.ErrorMessage = ex.Message
            RaiseEvent [Error]($"BOOL array write exception for {tagName}: {ex.Message}", ex)
        End Try

        ' Single exit
        Return result
    End Function

#End Region

#Region "Write chunks with (optimized) retry"

    'Write with retry (fixed delay)
    Private Async Function WriteWithOptimizedRetry(nativeTag As NativeTag,
                                                  timeoutMs As Integer,
                                                  tagName As String) As Task(Of Boolean)

        ' _maxRetries counts total attempts, so there are at most 3 writes with 100 ms between
        ' them. Worst case is 3 × timeoutMs + 200 ms, which is 6200 ms at the default timeout. An
        ' exception counts as a failed attempt and is not reported.
        For attempt As Integer = 1 To _maxRetries

            Try
                Dim writeResult As Integer = LibPlcTagMethods.plc_tag_write(nativeTag.Handle, timeoutMs)

                If writeResult = 0 Then
                    Return True
                End If
            Catch ex As Exception
                ' Continue retry
            End Try

            ' Only delay if not the last attempt
            If attempt < _maxRetries Then
                Await Task.Delay(_retryDelayMs)
            End If
        Next

        Return False
    End Function

#Region "Dedicated write"

    ' =========================================================================================================
    '////////////////////  SUBROUTINE FOR DEDICATED CONNECTION ////////////////////
    ' =========================================================================================================

    Private Async Function WriteUsingDedicatedConnection(tagName As String, value As Object, dataType As PlcDataType, timeoutMs As Integer) As Task(Of WriteResult)

        Dim result As New WriteResult(tagName, value, dataType)

        Try
            ' Step 1: Try special boolean write, or string handling first, no native tag processing
            ' ----------------------------------------------------------------------------------------
            If dataType = PlcDataType.BOOL AndAlso IsPureArrayElementTag(tagName) AndAlso _config.ProcessorType <> ProcessorType.MICRO800 Then
                Return Await WriteBoolArrayElement(tagName, CBool(value), timeoutMs)

            ElseIf _config.ProcessorType = ProcessorType.MICRO800 AndAlso dataType = PlcDataType.STR Then
                Dim success = Await WriteMicro800StringSplit(tagName, Convert.ToString(value), timeoutMs)
                result.Success = success
                result.WriteDurationMs = (DateTime.UtcNow - result.Timestamp).TotalMilliseconds

                If Not success Then
                    result.ErrorMessage = "Micro800 STRING split write failed"
                End If

                ' A string is a single write command and the success/failure checked only ONCE
                Return result
            End If

            ' Step 2: For object CLX Write and all other Micro8 string writes:
            ' Build optimized WRITE tag string for the generic type
            '--------------------------------------------------------------------
            Dim tagString As String = TagStringBuilder.BuildWriteTagString(_config, tagName, dataType)
            Dim nativeTag As NativeTag = New NativeTag(tagString)

                Try
                    ' Step 4: Set the value in the tag buffer (synchronous, fast, no native tag processing)
                    If Not SetValueInTag(nativeTag, value, dataType, tagName) Then
                        result.Success = False
                        result.ErrorMessage = "Failed to set value in tag buffer"

                        ' A single tag read/write operation so the success/failure is checked only ONCE
                        Return result
                    End If

                    ' Step 5: Set dataType value(s) in the PLC
                    ' PLC set() method is very fast as it Only sends value and no other type/address info, very optimized
                    ' CPU time for set() is less than for get()        
                    Dim success As Boolean

                    ' --- APPLY NORMAL RETRY LOGIC ---
                    success = Await WriteWithRetry(nativeTag, timeoutMs, tagName)

                    ' --- END RETRY LOGIC ---

                    result.Success = success
                    result.WriteDurationMs = (DateTime.UtcNow - result.Timestamp).TotalMilliseconds

                    If Not success Then
                        result.ErrorMessage = $"Dedicated write failed after {_maxRetries} retries"
                        RaiseEvent Warning($"Dedicated write failed for tag {tagName}")
                    End If

                Finally
                    ' DISPOSE - NOTICE: ONLY dispose the native tag
                    If nativeTag IsNot Nothing Then
                        nativeTag.Dispose()
                    End If
                End Try

        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = ex.Message
            RaiseEvent [Error]($"Dedicated connection write exception: {ex.Message}", ex)
        End Try

        Return result

    End Function

#End Region

#End Region

#Region "Write Tag - WithConfirmation"

    Public Async Function WriteTagWithConfirmation(tagName As String, value As Object, dataType As PlcDataType,
                                                  Optional writeTimeoutMs As Integer = 0,
                                                  Optional confirmationTimeoutMs As Integer = 0,
                                                  Optional maxConfirmationAttempts As Integer = 3) As Task(Of WriteWithConfirmationResult)


        If _disposed Then Throw New ObjectDisposedException("PlcWriteEngine")

        ' Use default timeouts if not specified
        Dim effectiveWriteTimeout As Integer = If(writeTimeoutMs <= 0, _defaultWriteTimeout, writeTimeoutMs)
        ' The confirmation timeout applies to each read-back attempt.
        Dim effectiveConfirmationTimeout As Integer = If(confirmationTimeoutMs <= 0, _defaultConfirmationTimeout, confirmationTimeoutMs)

        ' Create result object
        Dim result As New WriteWithConfirmationResult(tagName, value, dataType)

        Try

            ' Step 1: Perform the write operation
            Dim writeResult As WriteResult = Await WriteTag(tagName, value, dataType, effectiveWriteTimeout)
            result.WriteResult = writeResult

            ' A failed write returns before any read-back is attempted.
            If Not writeResult.Success Then
                result.Success = False
                result.ErrorMessage = $"Write operation failed: {writeResult.ErrorMessage}"
                Return result
            End If

            ' Step 2: Confirm the write by reading back the value
            Dim confirmationResult As ConfirmationResult = Await ConfirmWriteValue(tagName, value, dataType,
                                                                                         effectiveConfirmationTimeout, maxConfirmationAttempts)

            ' Step 3: Build the final result
            result.Success = confirmationResult.Success
            ' Success here means the read value matched. A value that reads but differs leaves
            ' Success and ValuesMatch both False.
            result.ConfirmationAttempts = confirmationResult.Attempts
            result.FinalReadValue = confirmationResult.ReadValue
            result.ValuesMatch = confirmationResult.ValuesMatch
            result.TotalDurationMs = (DateTime.UtcNow - result.Timestamp).TotalMilliseconds

            If Not confirmationResult.Success Then
                result.ErrorMessage = confirmationResult.ErrorMessage
                RaiseEvent Warning($"Write confirmation failed for tag {tagName}: {confirmationResult.ErrorMessage}")
            Else
                RaiseEvent Info($"Write with confirmation successful for tag {tagName}: {value} = {confirmationResult.ReadValue}")
            End If

        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = ex.Message
            RaiseEvent [Error]($"Exception in write with confirmation for tag {tagName}: {ex.Message}", ex)
        End Try

        RaiseEvent WriteWithConfirmationCompleted(result)
        Return result

    End Function
#End Region

#Region "Write Tags - Bulk (and Grouped), (without and with Confirmation)"

    ''' <summary>
    ''' A failure inside the Try, for example writeRequests being Nothing, goes to the Error event.
    ''' The results gathered so far are still published and returned.
    ''' </summary>
    Public Async Function WriteTags(writeRequests As List(Of WriteRequest)) As Task(Of List(Of WriteResult))
        If _disposed Then Throw New ObjectDisposedException("PlcWriteEngine")

        Dim allResults As New List(Of WriteResult)

        Try
            RaiseEvent Info($"Starting bulk write operation for {writeRequests.Count} tags")

            ' STEP 1: Extract BOOL array writes for grouping
            Dim boolArrayWrites = writeRequests.Where(Function(r)
                                                          ' This predicate and the next are exact complements,
                                                          ' so each request lands in exactly one list. They
                                                          ' mirror the check in the single-tag write paths.
                                                          Return r.DataType = PlcDataType.BOOL AndAlso IsPureArrayElementTag(r.TagName) AndAlso _config.ProcessorType <> ProcessorType.MICRO800
                                                      End Function).ToList()

            ' All other write types
            Dim otherWrites = writeRequests.Where(Function(r)
                                                      Return r.DataType <> PlcDataType.BOOL OrElse Not IsPureArrayElementTag(r.TagName) OrElse _config.ProcessorType = ProcessorType.MICRO800
                                                  End Function).ToList()

            ' STEP 2: Process grouped BOOL array writes
            If boolArrayWrites.Any() Then
                ' BOOL array bits are written first, one DWORD group at a time. The returned list
                ' therefore holds all BOOL results before the other results, not in request order.
                Dim boolResults = Await WriteBoolArrayTagsGrouped(boolArrayWrites)
                allResults.AddRange(boolResults)
            End If

            ' STEP 3: Process all other write types
            If otherWrites.Any() Then
                ' At most 5 non-BOOL writes run at once, and each still creates and disposes its
                ' own native tag.
                Dim semaphore As New SemaphoreSlim(5, 5)

                Try
                    Dim otherTasks = otherWrites.Select(Function(req) WriteWithSemaphore(req, semaphore)).ToArray()
                    ' Task.WhenAll returns results in the order of otherWrites.
                    Dim otherResults = Await Task.WhenAll(otherTasks)
                    allResults.AddRange(otherResults)
                Finally
                    ' 6) DISPOSE - Immediate cleanup to prevent memory leaks
                    If semaphore IsNot Nothing Then
                        semaphore.Dispose()
                    End If
                End Try
            End If

            Dim successCount = allResults.Where(Function(r) r.Success).Count()
            RaiseEvent Info($"Bulk write completed: {successCount}/{allResults.Count} successful")

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in bulk write operation: {ex.Message}", ex)
        End Try

        RaiseEvent BulkWriteCompleted(allResults)
        Return allResults

    End Function

    Private Async Function WriteBoolArrayTagsGrouped(boolWrites As List(Of WriteRequest)) As Task(Of List(Of WriteResult))

        ' 1) Initialize a results list
        Dim allResults As New List(Of WriteResult)

        ' 3) Group requests by their DWORD container key
        For Each group In boolWrites.GroupBy(Function(r)
                                                 ' The key is the base name plus the DWORD index,
                                                 ' e.g. "Flags[70]" gives 70 \ 32 = 2 and the key
                                                 ' "Flags|2". IndexOf("[") always finds a bracket
                                                 ' because only names that pass IsPureArrayElementTag
                                                 ' reach this method.
                                                 Dim keyBase = r.TagName.Substring(0, r.TagName.IndexOf("["))
                                                 Dim keyIndex = ExtractArrayIndex(r.TagName) \ 32
                                                 Return $"{keyBase}|{keyIndex}"
                                             End Function)       ' e.g. "BoolEventFlag|2"

            ' 4) Materialize the members of this DWORD group
            Dim members = group.ToList()

            ' 5) Derive the single DWORD tag name
            Dim firstRequest = members.First()
            Dim baseTag = firstRequest.TagName.Substring(0, firstRequest.TagName.IndexOf("["c))
            Dim arrayIndex = ExtractArrayIndex(firstRequest.TagName)
            Dim dwordIndex = arrayIndex \ 32
            ' All members share the key, so the DWORD name taken from the first request holds for
            ' the whole group.
            Dim dwordTagName = $"{baseTag}[{dwordIndex}]"

            Dim tagString As String
            Dim nativeTag As NativeTag

            Try

                ' 7) Build the native tag string once
                tagString = TagStringBuilder.BuildWriteTagString(_config, dwordTagName, PlcDataType.BOOL)
                nativeTag = New NativeTag(tagString)

                Try
                    ' 8) Read the current DWORD value
                    Dim currentReadResult = LibPlcTagMethods.plc_tag_read(nativeTag.Handle, _defaultWriteTimeout)

                    ' The read fills the buffer with the controller's current DWORD, so bits not
                    ' named in this group are written back with the values just read. The read
                    ' uses the default write timeout.
                    If currentReadResult <> 0 Then
                        For Each req In members
                            allResults.Add(New WriteResult(req.TagName, req.Value, req.DataType) With {
                                .Success = False,
                                .ErrorMessage = $"Failed to read current DWORD value: error {currentReadResult}"
                            })
                        Next
                        ' Continue For skips the 10 ms delay at the end of the loop, while the
                        ' Finally still disposes the tag.
                        Continue For
                    End If

                    Dim currentDword As UInt32 = LibPlcTagMethods.plc_tag_get_uint32(nativeTag.Handle, 0)

                    ' 10) Apply all bit settings to the DWORD
                    Dim allBitsSet As Boolean = True
                    ' Bits are set in list order on one buffer. If two requests name the same bit,
                    ' the later one decides the written value, and every member of the group then
                    ' gets the same success flag.
                    For Each req In members
                        Dim bitInDword As Integer = ExtractArrayIndex(req.TagName) Mod 32
                        Dim boolValue As Boolean = CBool(req.Value)
                        Dim boolAsInt As Integer = If(boolValue, 1, 0)

                        ' Any single set_bit failure fails the whole group, and nothing is
                        ' written.
                        Dim setBitResult = LibPlcTagMethods.plc_tag_set_bit(nativeTag.Handle, bitInDword, boolAsInt)

                        If setBitResult <> 0 Then
                            RaiseEvent Warning($"plc_tag_set_bit failed for bit {bitInDword}: error {setBitResult}")
                            allBitsSet = False
                        End If
                    Next

                    If Not allBitsSet Then
                        For Each req In members
                            allResults.Add(New WriteResult(req.TagName, req.Value, req.DataType) With {
                                .Success = False,
                                .ErrorMessage = "Failed to set one or more bits"
                            })
                        Next
                        Continue For
                    End If

                    ' 11) Read the transformed DWORD value
                    Dim modifiedDword As UInt32 = LibPlcTagMethods.plc_tag_get_uint32(nativeTag.Handle, 0)

                    ' 12) Write the modified DWORD back to the PLC
                    Dim success = Await WriteWithOptimizedRetry(nativeTag, _defaultWriteTimeout, dwordTagName)

                    ' WriteDurationMs is 0 for grouped results; time is not measured per bit.
                    For Each req In members
                        allResults.Add(New WriteResult(req.TagName, req.Value, req.DataType) With {
                            .Success = success,
                            .ErrorMessage = If(success, "", "DWORD write failed"),
                            .WriteDurationMs = 0
                        })
                    Next

                Finally
                    ' 6) DISPOSE - Immediate cleanup to prevent memory leaks
                    If nativeTag IsNot Nothing Then
                        nativeTag.Dispose()
                    End If
                End Try

            Catch ex As Exception
                RaiseEvent [Error]($"Exception writing BOOL DWORD group: {ex.Message}", ex)
                For Each req In members
                    allResults.Add(New WriteResult(req.TagName, req.Value, req.DataType) With {
                        .Success = False,
                        .ErrorMessage = ex.Message
                    })
                Next
            End Try

            ' 13) Short delay between DWORD groups
            Await Task.Delay(10)

        Next group

        ' 14) Return collected results
        Return allResults


    End Function


    ''' <summary>
    ''' Handles one request at a time through the single-tag confirmation path, so BOOL array bits
    ''' here get one read-modify-write each instead of being grouped by DWORD. This method raises no
    ''' BulkWriteCompleted event, and the 50 ms delay follows every request, including the last.
    ''' </summary>
    Public Async Function WriteTagsWithConfirmation(writeRequests As List(Of WriteRequest)) As Task(Of List(Of WriteWithConfirmationResult))

        If _disposed Then Throw New ObjectDisposedException("PlcWriteEngine")

        Dim allResults As New List(Of WriteWithConfirmationResult)

        Try
            RaiseEvent Info($"Starting bulk write with confirmation for {writeRequests.Count} tags")

            ' Step 2: SINGLE PLACE that calls WriteTagWithConfirmation
            For Each req In writeRequests
                ' Default timeouts and three read-back attempts are fixed for every request.
                Dim confirmResult = Await WriteTagWithConfirmation(req.TagName, req.Value, req.DataType, 0, 0, 3)
                allResults.Add(confirmResult)

                ' Keep the delay for safety
                Await Task.Delay(50)
            Next

            ' Step 3: Log summary
            Dim successCount = allResults.Where(Function(r) r.Success).Count()
            RaiseEvent Info($"Bulk write with confirmation completed: {successCount}/{allResults.Count} successful")

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in bulk write with confirmation: {ex.Message}", ex)
        End Try

        Return allResults
    End Function

    'Write with semaphore control
    Private Async Function WriteWithSemaphore(request As WriteRequest, semaphore As SemaphoreSlim) As Task(Of WriteResult)
        ' Every non-BOOL write waits here, which keeps the concurrency limit set by the caller.
        Await semaphore.WaitAsync()

        Try
            ' ONLY CALLS WriteTag - never the confirmation version
            Return Await WriteTag(request.TagName, request.Value, request.DataType)
        Finally
            ' Releasing in Finally keeps a slot free if WriteTag throws, as it does with
            ' ObjectDisposedException before its own Try.
            semaphore.Release()
        End Try
    End Function

    ' ═══════════════════════════════════════════════════════════════════
    ' MICRO800-SPECIFIC CONFIRMATION OPERATIONS
    ' ═══════════════════════════════════════════════════════════════════

    '<summary>
    'Write function for Micro800 STRING.
    '    Byte 0 holds the length, followed by up to 80 characters.
    '    The native buffer is resized if it is too small; otherwise the string is truncated.
    '</summary>    
    Private Async Function WriteMicro800StringSplit(tagName As String, value As String, timeoutMs As Integer) As Task(Of Boolean)
        Try
            ' Step 1: Determine dimensions
            Dim maxStringLen As Integer = Math.Min(value.Length, 80)
            ' One length byte plus the characters, e.g. "HELLO" needs 6 bytes. Text beyond 80
            ' characters is dropped.
            Dim numericDim As Integer = maxStringLen + 1

            ' Step 2: Get a PLC tag instance for writing the main data buffer
            Dim tagString As String = $"{_config.TagStringPrefix}&name={tagName}"
            ' This tag string carries only the prefix and the name, not the write parameters that
            ' TagStringBuilder adds for other types.
            Dim nativeTag As New NativeTag(tagString)

            Try
                ' Step 3: Read main buffer
                Dim readResult As Integer = LibPlcTagMethods.plc_tag_read(nativeTag.Handle, timeoutMs)
                ' Reading first also leaves bytes past the new length holding the controller's
                ' current contents.
                If readResult <> 0 Then
                    RaiseEvent Warning($"Micro800 STRING read failed: error {readResult}")
                    Return False
                End If

                ' Step 4: Check/resize buffer if needed (only affects native buffer)
                Dim actual As Integer = LibPlcTagMethods.plc_tag_get_size(nativeTag.Handle)
                ' The size is checked after the read because the read fills the native buffer.
                ' When the resize fails the text is cut to fit, e.g. a 4-byte buffer keeps the
                ' length byte plus 3 characters.
                If actual < numericDim Then
                    Dim rc As Integer = LibPlcTagMethods.plc_tag_set_size(nativeTag.Handle, numericDim)
                    If rc = 0 Then
                        actual = LibPlcTagMethods.plc_tag_get_size(nativeTag.Handle)
                    Else
                        RaiseEvent Warning($"Micro800 STRING: Resize failed ({rc}), will truncate")
                        maxStringLen = Math.Max(0, actual - 1)
                    End If
                End If

                ' Step 5a: Set length byte
                LibPlcTagMethods.plc_tag_set_uint8(nativeTag.Handle, 0, CByte(maxStringLen))

                ' Step 5b: Set character bytes
                For i As Integer = 0 To maxStringLen - 1
                    ' Only the low byte of each UTF-16 character is stored, so a character above
                    ' U+00FF loses its high byte (U+0141 is stored as &H41).
                    LibPlcTagMethods.plc_tag_set_uint8(nativeTag.Handle, 1 + i, CByte(AscW(value(i)) And &HFF))
                Next

                ' Step 5c: Flush main buffer to PLC
                Dim writeResult As Integer = LibPlcTagMethods.plc_tag_write(nativeTag.Handle, timeoutMs)

                If writeResult <> 0 Then
                    RaiseEvent Warning($"Micro800 STRING write failed: error {writeResult}")
                    Return False
                End If

                RaiseEvent Info($"Micro800 STRING write: {tagName} = '{value.Substring(0, maxStringLen)}'")

                Return True

            Finally
                ' Step 6: DISPOSE - Immediate cleanup to prevent memory leaks
                If nativeTag IsNot Nothing Then
                    nativeTag.Dispose()
                End If
            End Try

        Catch ex As Exception
            RaiseEvent [Error]($"Micro800 STRING write exception: {ex.Message}", ex)
            Return False

        End Try

    End Function

    ' ===== WITH RETRY IMPLEMENTATION =====

    'Write with retry logic
    Private Async Function WriteWithRetry(nativeTag As NativeTag, timeoutMs As Integer, tagName As String) As Task(Of Boolean)

        ' Same attempt count as the fixed-delay version, but every failed attempt raises a Warning
        ' with the decoded error code.
        For attempt As Integer = 1 To _maxRetries

            Try

                Dim writeResult As Integer = LibPlcTagMethods.plc_tag_write(nativeTag.Handle, timeoutMs)

                If writeResult = 0 Then
                    Return True
                Else
                    RaiseEvent Warning($"{tagName} attempt {attempt} failed with error {writeResult}: {GetErrorMessage(writeResult)}")
                End If

            Catch ex As Exception
                RaiseEvent Warning($"Write attempt {attempt} exception for {tagName}: {ex.Message}")
            End Try

            If attempt < _maxRetries Then
                ' Delays grow 100 ms, then 200 ms, so the worst case is 3 × timeoutMs + 300 ms.
                Await Task.Delay(_retryDelayMs * attempt) ' Linear backoff
            End If

        Next

        Return False

    End Function

    ' ===== CONFIRMATION IMPLEMENTATION =====
    '<summary>
    'Confirm write value by reading back with retries
    '</summary>
    Private Async Function ConfirmWriteValue(tagName As String, expectedValue As Object, dataType As PlcDataType,
                                               timeoutMs As Integer, maxAttempts As Integer) As Task(Of ConfirmationResult)

        Dim result As New ConfirmationResult()
        Dim nativeTag As NativeTag = Nothing

        ' A maxAttempts of zero or less skips the loop and reports failure. Each attempt waits up
        ' to timeoutMs, so with the defaults the worst case is 3 × 5000 ms + 2 × 20 ms = 15040 ms.
        For attempt As Integer = 1 To maxAttempts

            Try
                ' Build read tag string
                Dim tagString As String = TagStringBuilder.BuildIndividualTagString(_config, tagName, dataType)
                ' A fresh tag is built for every attempt, and the inner Finally disposes it before
                ' the next attempt replaces it.
                nativeTag = New NativeTag(tagString)

                Try
                    ' Read current value with fast individual read
                    Dim readSuccess = Await nativeTag.ReadAsync(timeoutMs)

                    If readSuccess Then
                        Dim actualValue = GetValueFromReadTag(nativeTag, dataType)
                        result.ReadValue = actualValue
                        ' Attempts and ReadValue change only on a successful read, so after a
                        ' mismatch they hold the last value read.
                        result.Attempts = attempt

                        ' Compare values
                        If ValuesAreEqual(expectedValue, actualValue, dataType) Then
                            result.Success = True
                            result.ValuesMatch = True
                            Return result ' SUCCESS - exit immediately
                        End If
                    Else
                        RaiseEvent Warning($"Confirmation read failed for {tagName} on attempt {attempt}")
                    End If
                Finally
                    ' DISPOSE - Immediate cleanup to prevent memory leaks
                    If nativeTag IsNot Nothing Then
                        nativeTag.Dispose()
                    End If
                End Try

            Catch ex As Exception
                RaiseEvent Warning($"Confirmation attempt {attempt} exception for {tagName}: {ex.Message}")
            End Try

            ' Wait before next attempt
            If attempt < maxAttempts Then
                Await Task.Delay(20)
            End If

        Next

        ' Failed to confirm after all attempts
        result.Success = False
        result.ErrorMessage = $"Failed to confirm value after {maxAttempts} attempts"
        ' Overwrites any Attempts count set by a successful but mismatching read.
        result.Attempts = maxAttempts

        Return result
    End Function

#End Region


End Class
