Imports System.Text

''' <summary>
''' Centralized EIP tag string construction with single responsibility
''' Handles all MVCMD tag string operations (build, validate, extract)
''' </summary>
Public Class TagStringBuilder

    ''' <summary>
    ''' Build MVCMD tag string for PLC identity reading
    ''' CRITICAL: Protocol does NOT include &path= parameter (PLC identity specification)
    ''' Returns PLC serial number and product name
    ''' Uses library auto-detection (no &cpu= parameter)
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <returns>MVCMD tag string for PLC identity data</returns>
    Public Shared Function BuildPlcIdentityTagString(config As PlcConnectionConfig) As String
        ' Uses only the prefix plus fixed values: one element of 64 bytes at the fixed name below.
        Dim sb As New StringBuilder()

        ' Start with base config prefix (gateway + port)
        sb.Append(config.TagStringPrefix)

        ' PLC identity specific parameters
        sb.Append("&elem_size=64")
        sb.Append("&elem_count=1")

        ' Special PLC identity path: @0x01/1
        sb.Append("&name=@0x01/1")

        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Build MVCMD tag string for Timer structure reading
    ''' Format: "protocol=ab-eip&gateway=IP&path=BACKPLANE,SLOT&cpu=LGX&elem_size=12&elem_count=COUNT&name=TIMER[0]"
    ''' Timer structure: 12 bytes per instance (DN/TT/EN bits, PRE, ACC values)
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="arrayName">Timer array name (e.g., "TIMER")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of timer elements to read</param>
    ''' <returns>MVCMD tag string for Timer structure array</returns>
    Public Shared Function BuildTimerStructureTagString(config As PlcConnectionConfig, arrayName As String, startIndex As Integer, elementCount As Integer) As String
        ' Reads elementCount consecutive timers starting at arrayName[startIndex], 12 bytes each;
        ' for example, 5 timers from TIMER[10] span 60 bytes. Both numbers are written as given,
        ' so callers keep them in range.
        Dim sb As New StringBuilder()

        ' Start with base config prefix
        sb.Append(config.TagStringPrefix)

        ' Timer structure parameters: 12 bytes per timer
        sb.Append("&elem_size=12")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", arrayName, startIndex)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build tag string for individual Timer element (e.g., "TIMER[0].ACC")
    ''' Used for precise member access within Timer structures
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="tagName">Full timer tag name (e.g., "TIMER[0]")</param>
    ''' <param name="element">Timer element (EN, TT, DN, PRE, ACC)</param>
    ''' <returns>MVCMD tag string for individual timer element</returns>
    Public Shared Function BuildIndividualTimerTagString(config As PlcConnectionConfig, tagName As String, element As String) As String
        ' Sends neither elem_size nor elem_count, only name=tagName.element, for example
        ' TIMER[0].ACC.
        Dim sb As New StringBuilder()

        ' Start with base config prefix
        sb.Append(config.TagStringPrefix)

        ' Individual timer element access: TIMER[0].ACC
        ' No explicit data type needed - device infers from structure definition
        sb.AppendFormat("&name={0}.{1}", tagName, element)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build tag string for DINT array (32-bit signed integers)
    ''' Used for PLC controller array operations
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="arrayName">Array base name (e.g., "HMI_DINTArrayTag")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of elements to read</param>
    ''' <returns>MVCMD tag string for DINT array</returns>
    Public Shared Function BuildDintArrayTagString(config As PlcConnectionConfig, arrayName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)
        sb.Append("&elem_size=4")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", arrayName, startIndex)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build tag string for REAL array (IEEE 754 32-bit floating point)
    ''' Used for PLC controller array operations
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="arrayName">Array base name (e.g., "HMI_REALArrayTag")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of elements to read</param>
    ''' <returns>MVCMD tag string for REAL array</returns>
    Public Shared Function BuildRealArrayTagString(config As PlcConnectionConfig, arrayName As String, startIndex As Integer, elementCount As Integer) As String
        ' For the same arguments this produces exactly the string BuildDintArrayTagString does.
        ' Both types are 4 bytes, so the type is not encoded and the caller decides how to decode
        ' the data.
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)
        sb.Append("&elem_size=4")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", arrayName, startIndex)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads a BOOL range as whole DINTs, since 32 BOOLs share one DINT. The string starts at the
    ''' DINT holding bit startIndex, so the caller must skip startIndex Mod 32 bits in the first
    ''' DINT to reach the first requested value.
    ''' </summary>
    Public Shared Function BuildBoolArrayTagString(config As PlcConnectionConfig, arrayName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)
        
        ' BOOL arrays are packed into DINT elements - calculate packed size
        ' Formula: endIndex = startIndex + elementCount - 1 to avoid inclusive math bug
        Dim endIndex As Integer = startIndex + elementCount - 1
        Dim firstDintIndex As Integer = startIndex \ 32
        Dim lastDintIndex As Integer = endIndex \ 32
        Dim packedElementCount As Integer = lastDintIndex - firstDintIndex + 1
        
        sb.Append("&elem_size=4")
        sb.AppendFormat("&elem_count={0}", packedElementCount)
        ' The name carries the DINT index, not the BOOL index: bits 40..50 give name=arrayName[1]
        ' with elem_count=1.
        sb.AppendFormat("&name={0}[{1}]", arrayName, firstDintIndex)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build individual tag string for single tag operations (BOOL tags and individual tag monitoring)
    ''' This is the magic string: protocol=ab-eip&gateway=192.168.20.13&path=1,4&cpu=LGX&name=Program:BOOLCollection.Bool03
    ''' CRITICAL BOOL ARRAY FIX: Array elements like _IO_EM_DI_02[48] are packed into DINT arrays
    ''' </summary>
    ''' <param name="config">PLC connection configuration with IP, backplane, slot</param>
    ''' <param name="tagName">Tag name to read (e.g., "Program:BOOLCollection.Bool03")</param>
    ''' <param name="dataType">PLC data type for the tag</param>
    ''' <returns>MVCMD tag string</returns>
    Public Shared Function BuildIndividualTagString(config As PlcConnectionConfig, tagName As String, dataType As PlcDataType) As String
        ' The order of the checks matters. Micro800 STR must be tested before the generic STR
        ' branch. Both STR branches return before the processor split, so STR never reaches
        ' GetElementSize from this method.
        Dim sb As New StringBuilder()

        ' Start with base config prefix
        sb.Append(config.TagStringPrefix)

        ' Handle STR (STRING) types with special formatting for CIP protocol
        ' For Micro800 processors, STR data type is supported and reads as UDTs
        If config.ProcessorType = ProcessorType.MICRO800 AndAlso dataType = PlcDataType.STR Then
            ' Micro800 processors: Use MVCMD approach without explicit STR parameters
            sb.AppendFormat("&name={0}", tagName)
            Return sb.ToString()
        ElseIf dataType = PlcDataType.STR Then
            ' For STRING data types, we need additional parameters to correctly read CIP string structure
            sb.Append("&str_is_counted=1")
            sb.Append("&str_count_word_bytes=4")  ' Standard 4-byte length prefix for STRING structures
            sb.Append("&str_is_zero_terminated=0")
            sb.Append("&str_pad_bytes=0")
            sb.Append("&str_max_capacity=80")
            sb.AppendFormat("&name={0}", tagName)
            Return sb.ToString()
        End If
        
        ' Handle Micro800 vs ControlLogix processors differently
        If config.ProcessorType = ProcessorType.MICRO800 Then
            ' Micro800 processors: Use MVCMD approach with a single element
            ' Map data types to specific elem_size values as working in MVCMD
            Select Case dataType
                Case PlcDataType.BOOL, PlcDataType.SINT, PlcDataType.USINT, PlcDataType.Byte_Type
                    sb.Append("&elem_size=1")  ' 8-bit data types
                Case PlcDataType.INT, PlcDataType.UINT, PlcDataType.WORD
                    sb.Append("&elem_size=2")  ' 16-bit data types
                Case PlcDataType.DINT, PlcDataType.REAL, PlcDataType.UDINT, PlcDataType.DWORD
                    sb.Append("&elem_size=4")  ' 32-bit data types
                Case PlcDataType.LINT, PlcDataType.LREAL, PlcDataType.ULINT, PlcDataType.LWORD
                    sb.Append("&elem_size=8")  ' 64-bit data types
                ' For scalar types these sizes match GetElementSize. Structure types such as TIMER
                ' or PID land here and get 4, whereas GetElementSize would give 12 to 40.
                Case Else
                    sb.Append("&elem_size=4")  ' Default to 32-bit (DINT/REAL)
            End Select
            sb.Append("&elem_count=1")  ' Always 1 for Micro800 (no bulk operations)
            sb.AppendFormat("&name={0}", tagName)
            Return sb.ToString()
        End If
        
        ' ControlLogix processors: Use original format with elem_count
        ' CRITICAL BUG FIX: Handle BOOL arrays with proper element sizing and individual indexing
        If dataType = PlcDataType.BOOL AndAlso IsArrayElement(tagName) Then
            ' A missing or non-numeric index comes back as 0, which routes the tag to the
            ' low-index branch with its name passed through unchanged.
            Dim arrayIndex As Integer = ExtractArrayIndex(tagName)
            Dim baseArrayName As String = ExtractArrayBaseName(tagName)
            
            ' Indexes 0..31 all fall in DINT 0, so the tag name is sent as written and a single
            ' byte is requested.
            If arrayIndex <= 31 Then
                ' CASE 1: Low indices (0-31) - Use direct BOOL tag access
                ' BOOL type elements are 1 byte each, even though CIP packs them logically
                sb.Append("&elem_size=1")
                sb.Append("&elem_count=1")
                sb.AppendFormat("&name={0}", tagName)
            Else
                ' CASE 2: High indices (32+) - Use DINT address mapping with individual access
                ' CRITICAL: Always use DINT (4 bytes) for ALL high-index arrays (32-1023)
                ' This fixes the _IO_EM_DO[83] hardware addressing bug completely
                ' The Logix Designer "DINT 81 to 112" display is just a UI abstraction
                Dim packedDINTIndex As Integer = arrayIndex \ 32  ' Pack multiple BOOLs into each DINT element
                
                ' Native ControlLogix format: &elem_size=4&elem_count=1&name=Array[PACKED_INDEX]
                ' Read exactly 1 DINT element containing the specific BOOL tag
                sb.Append("&elem_size=4")  ' DINT element size (4 bytes, not 1 byte BOOL)
                sb.Append("&elem_count=1")  ' Read 1 DINT containing multiple BOOLs
                ' Example: _IO_EM_DO[83] gives 83 \ 32 = 2, so the string names _IO_EM_DO[2]. The
                ' bit position inside that DINT (83 Mod 32 = 19) is not in the string; the caller
                ' must take it from the original tag name.
                sb.AppendFormat("&name={0}[{1}]", baseArrayName, packedDINTIndex)  ' Packed array notation
            End If
        Else
            ' Set data type size - ensuring all PlcDataType enum values are handled
            Dim elementSize As Integer = GetElementSize(dataType)
            sb.AppendFormat("&elem_size={0}", elementSize)
            sb.Append("&elem_count=1")  ' Count is always 1 for individual tags
            sb.AppendFormat("&name={0}", tagName)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build tag string for individual tag write operations
    ''' CRITICAL: Uses &name=tagname format (NOT &path=)
    ''' Prevents error -32634 (EIP_ER_NO_TAG)
    ''' </summary>
    ''' <param name="config">PLC connection configuration with IP, backplane, slot</param>
    ''' <param name="tagName">Tag name to write</param>
    ''' <param name="dataType">PLC data type for the tag</param>
    ''' <returns>MVCMD tag string</returns>
    Public Shared Function BuildWriteTagString(config As PlcConnectionConfig, tagName As String, dataType As PlcDataType) As String
        ' There is no Micro800 branch for non-STR types here, so Micro800 writes get the
        ' ControlLogix sizing, except that BOOL array elements are addressed directly as in reads.
        Dim sb As New StringBuilder()

        ' Start with base config prefix
        sb.Append(config.TagStringPrefix)

        ' Handle STR (STRING) types with special formatting for CIP protocol
        ' For Micro800 processors, STR data type is supported
        If config.ProcessorType = ProcessorType.MICRO800 AndAlso dataType = PlcDataType.STR Then
            ' Micro800 processors: Use MVCMD approach without explicit STR parameters
            sb.AppendFormat("&name={0}", tagName)
            Return sb.ToString()
        ElseIf dataType = PlcDataType.STR Then
            ' For STRING data types, we need additional parameters to correctly read CIP string structure
            ' Based on Allen-Bradley CIP manual, String structure is: 4-byte signed LEN + 82-byte DATA[82] = 88 bytes total
            sb.Append("&str_is_counted=1")  ' Indicates counted string format
            sb.Append("&str_count_word_bytes=4")  ' Number of bytes for embedded length attribute is 4 Bytes LEN
            sb.Append("&str_is_zero_terminated=0")  ' Not zero-terminated (uses length prefix)
            sb.Append("&str_pad_bytes=0")  ' No padding bytes
            sb.Append("&str_max_capacity=80")  ' Max string length can be 80, this is what we expose to control logix user
            sb.AppendFormat("&name={0}", tagName)  ' Base tag name without array notation
            Return sb.ToString()
        End If

        ' CRITICAL BUG FIX: Handle BOOL arrays with proper element sizing and individual indexing
        If dataType = PlcDataType.BOOL AndAlso IsArrayElement(tagName) AndAlso config.ProcessorType <> ProcessorType.MICRO800 Then
            Dim arrayIndex As Integer = ExtractArrayIndex(tagName)
            Dim baseArrayName As String = ExtractArrayBaseName(tagName)
            
            If arrayIndex <= 31 Then
                ' CASE 1: Low indices (0-31) - Use direct BOOL tag access
                ' BOOL type elements are 1 byte each, even though CIP packs them logically
                sb.Append("&elem_size=1")
                sb.Append("&elem_count=1")
                sb.AppendFormat("&name={0}", tagName)
            Else
                ' CASE 2: High indices (32+) - Use DINT address mapping with individual access
                ' CRITICAL: Always use DINT (4 bytes) for ALL high-index arrays (32-1023)
                Dim packedDINTIndex As Integer = arrayIndex \ 32  ' Pack multiple BOOLs into each DINT element
                
                ' Native ControlLogix format: &elem_size=4&elem_count=1&name=Array[PACKED_INDEX]
                ' Read exactly 1 DINT element containing the specific BOOL tag
                sb.Append("&elem_size=4")  ' DINT element size (4 bytes, not 1 byte BOOL)
                sb.Append("&elem_count=1")  ' Read 1 DINT containing multiple BOOLs
                ' Example: index 83 gives name=baseArrayName[2], and the target is bit 19 of that
                ' DINT.
                sb.AppendFormat("&name={0}[{1}]", baseArrayName, packedDINTIndex)  ' Packed array notation
            End If
        Else
            ' Set data type size - ensuring all PlcDataType enum values are handled
            Dim elementSize As Integer = GetElementSize(dataType)
            sb.AppendFormat("&elem_size={0}", elementSize)
            sb.Append("&elem_count=1")  ' Count is always 1 for individual tags
            sb.AppendFormat("&name={0}", tagName)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build tag string for bulk write operations
    ''' Handles array elements (e.g., "HMI_DINTArrayTag[0]") and scalar tags
    ''' </summary>
    ''' <param name="config">PLC connection configuration with IP, backplane, slot</param>
    ''' <param name="baseName">Base tag name (without array index)</param>
    ''' <param name="startIndex">Starting array index (-1 for scalar tags)</param>
    ''' <param name="elementCount">Number of elements in bulk operation</param>
    ''' <param name="dataType">PLC data type for the elements</param>
    ''' <returns>MVCMD tag string for bulk writes</returns>
    Public Shared Function BuildBulkWriteTagString(config As PlcConnectionConfig,
                                                  baseName As String,
                                                  startIndex As Integer,
                                                  elementCount As Integer,
                                                  dataType As PlcDataType) As String
        Dim sb As New StringBuilder()

        ' Start with base config prefix
        sb.Append(config.TagStringPrefix)

        ' Handle array vs scalar tags
        Dim tagName As String = If(startIndex >= 0,
                                  $"{baseName}[{startIndex}]",
                                  baseName)

        ' Set element properties for bulk write
        Dim elementSize As Integer = GetElementSize(dataType)
        ' BOOL gets elem_size 1 here with the BOOL index left unchanged, unlike the packed DINT
        ' addressing in BuildBoolArrayTagString. STR gets 88.
        sb.AppendFormat("&elem_size={0}", elementSize)
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}", tagName)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Check if tag name represents an array element (contains brackets with valid index)
    ''' CRITICAL: Distinguishes array elements from UDT member access
    ''' Array element: _IO_EM_DI_02[48] - brackets directly after tag name
    ''' UDT member: VisionFault[20].10 - brackets followed by member access
    ''' </summary>
    ''' <param name="tagName">Tag name to check</param>
    ''' <returns>True if tag is an array element, False otherwise</returns>
    Private Shared Function IsArrayElement(tagName As String) As Boolean
        ' Must contain both brackets for basic array syntax
        If Not tagName.Contains("[") OrElse Not tagName.Contains("]") Then
            Return False
        End If
        
        ' CRITICAL FIX: Distinguish array elements from UDT member access with array indices
        ' Array element: "_IO_EM_DI_02[48]" - brackets directly after tag name, no member access
        ' UDT member: "VisionFault[20].10" - brackets followed by member access (.10)
        
        Dim closingBraceIndex As Integer = tagName.IndexOf("]")
        ' Only the first "]" is examined, and any "." after it, not only one directly after, marks
        ' member access. "Program:Coll.Arr[5]" counts as an array element because its dots come
        ' before the bracket; "A[1].B" does not. tagName must not be Nothing, because Contains
        ' would throw.
        If closingBraceIndex >= 0 AndAlso closingBraceIndex < tagName.Length - 1 Then
            ' Check if there's a period after the closing brace (indicates UDT member access)
            Dim nextChar As Integer = tagName.IndexOf("."c, closingBraceIndex + 1)
            If nextChar >= 0 Then
                ' This is UDT member access like VisionFault[20].10 - NOT an array element
                Return False
            End If
        End If
        
        ' Pure array element like _IO_EM_DI_02[48] or _IO_EM_DO[10]
        Return True
    End Function
    
    ''' <summary>
    ''' Build connection test tag string for early protocol validation
    ''' Uses EIP library immediate failure for non-existent dummy tag
    ''' </summary>
    ''' <param name="config">PLC connection configuration with IP, backplane, slot</param>
    ''' <returns>MVCMD tag string for connection validation</returns>
    Public Shared Function BuildConnectionTestTagString(config As PlcConnectionConfig) As String
        Dim sb As New StringBuilder()

        ' Start with base config prefix for network connection validation
        sb.Append(config.TagStringPrefix)

        ' Connection test parameters for early PLC connectivity validation
        ' Critical: Use guaranteed non-existent dummy tag name for immediate library failure
        ' Include timestamp and its lower digits to ensure uniqueness - prevents any tag caching
        Dim timestamp As Long = DateTime.UtcNow.Ticks
        Dim memoryAddress As Long = timestamp Mod 10000 ' Use lower digits for uniqueness
        Dim dummyTagName As String = $"CONN_TEST_DUMMY_{timestamp}_{memoryAddress}"

        If config.ProcessorType = ProcessorType.MICRO800 Then
            ' Micro800: Use element_size parameter for data size specification
            sb.Append("&name=" + dummyTagName)
            sb.Append("&element_size=4")  ' Standardized size for connection testing
            sb.Append("&debug_level=0")  ' Minimize logging for connection test
            sb.Append("&timeout=3000ms")  ' Short timeout for connection test
        Else
            ' ControlLogix: disable packing for the connection test
            sb.Append("&name=" + dummyTagName)
            sb.Append("&debug_level=0")  ' Minimize logging for connection test
            sb.Append("&timeout=3000ms")  ' Short timeout for connection test
            sb.Append("&allow_packing=0")  ' Disable packing to ensure immediate failure on non-existent tag
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Build MVCMD tag string for reading a complete UDT as raw bytes
    ''' Uses the actual UDT size as element size - same protocol as bulk optimization
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="tagName">Full UDT tag name</param>
    ''' <param name="udtSize">Total size of UDT in bytes</param>
    ''' <returns>MVCMD tag string for UDT bulk read</returns>
    Public Shared Function BuildUdtTagString(config As PlcConnectionConfig,
                                            tagName As String,
                                            udtSize As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' UDT-specific parameters - read UDT as raw bytes
        sb.AppendFormat("&elem_size={0}", udtSize)  ' Actual UDT size in bytes
        sb.Append("&elem_count=1")  ' Single UDT structure
        sb.AppendFormat("&name={0}", tagName)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Validate tag string format before sending to PLC
    ''' Prevents malformed tag strings from causing driver errors
    ''' </summary>
    ''' <param name="tagString">Tag string to validate</param>
    ''' <returns>True if valid, False otherwise</returns>
    Public Shared Function ValidateTagString(tagString As String) As Boolean
        If String.IsNullOrWhiteSpace(tagString) Then
            Return False
        End If

        ' Check for required parameters (prevents malformed strings)
        Dim requiredParams As String() = {"protocol=", "gateway=", "path=", "cpu=", "name="}

        For Each param In requiredParams
            If Not tagString.Contains(param) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Extract tag name from MVCMD tag string for response processing
    ''' </summary>
    ''' <param name="tagString">Full MVCMD tag string</param>
    ''' <returns>Extracted tag name or "Unknown"</returns>
    Public Shared Function ExtractTagName(tagString As String) As String
        Try
            ' Extract name parameter from tag string
            Dim nameIndex As Integer = tagString.IndexOf("name=")
            If nameIndex >= 0 Then
                ' 5 is the length of "name=".
                Dim nameStart As Integer = nameIndex + 5
                Dim nameEnd As Integer = tagString.IndexOf("&", nameStart)
                If nameEnd < 0 Then nameEnd = tagString.Length

                Return tagString.Substring(nameStart, nameEnd - nameStart)
            End If
        Catch
            ' Return unknown if extraction fails
        End Try

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Extract array index from tag name like "HMI_BoolArray[5]" or "Program:BOOLCollection.Bool03"
    ''' </summary>
    ''' <param name="tagName">Tag name to extract index from</param>
    ''' <returns>Array index or 0 if no index found</returns>
    Private Shared Function ExtractArrayIndex(tagName As String) As Integer
        ' Returns 0 for a null or blank name, for a name without brackets, and for an unparsable
        ' index, so callers cannot tell "no index" from a real index 0. Only the first "[" and the
        ' first "]" are used.
        If String.IsNullOrWhiteSpace(tagName) Then Return 0
        
        If tagName.Contains("[") Then
            Dim startIndex As Integer = tagName.IndexOf("[") + 1
            Dim endIndex As Integer = tagName.IndexOf("]")
            ' endIndex > startIndex rejects an empty "[]" and a "]" that appears before "[".
            If startIndex > 0 AndAlso endIndex > startIndex Then
                Dim indexStr As String = tagName.Substring(startIndex, endIndex - startIndex)
                Dim index As Integer
                ' Integer.TryParse rejects "1,2" from a two-dimensional index and a symbolic index
                ' such as "i"; both fall through to 0.
                If Integer.TryParse(indexStr, index) Then
                    Return index
                End If
            End If
        End If
        
        Return 0
    End Function
    
    ''' <summary>
    ''' Extract base array name from tag name like "HMI_BoolArray[5]" -> "HMI_BoolArray"
    ''' </summary>
    ''' <param name="tagName">Tag name to extract base name from</param>
    ''' <returns>Base array name without index</returns>
    Private Shared Function ExtractArrayBaseName(tagName As String) As String
        ' Returns "" for a null or blank name. Otherwise it keeps everything before the first "[",
        ' so "A[1].B[2]" gives "A".
        If String.IsNullOrWhiteSpace(tagName) Then Return ""
        
        If tagName.Contains("[") Then
            Dim bracketIndex As Integer = tagName.IndexOf("[")
            Return tagName.Substring(0, bracketIndex)
        End If
        
        Return tagName
    End Function

    ''' <summary>
    ''' The typed array builders below all share one pattern with a fixed elem_size. The bytes
    ''' covered equal elem_size × elementCount, for example 10 LINTs = 80 bytes.
    ''' </summary>
    Public Shared Function BuildSintArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for SINT arrays
        sb.Append("&elem_size=1")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildIntArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for INT arrays
        sb.Append("&elem_size=2")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildLintArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for LINT arrays
        sb.Append("&elem_size=8")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildLrealArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for LREAL arrays
        sb.Append("&elem_size=8")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildUsintArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for USINT arrays
        sb.Append("&elem_size=1")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildUintArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for UINT arrays
        sb.Append("&elem_size=2")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildUdintArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for UDINT arrays
        sb.Append("&elem_size=4")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildUlintArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for ULINT arrays
        sb.Append("&elem_size=8")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The 12 here has to stay in step with GetElementSize for COUNTER, which
    ''' BuildBulkWriteTagString uses for the same type.
    ''' </summary>
    Public Shared Function BuildCounterStructureTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for COUNTER structure arrays (12 bytes each)
        sb.Append("&elem_size=12")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildControlStructureTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for CONTROL structure arrays (12 bytes each)
        sb.Append("&elem_size=12")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The 40 here has to stay in step with GetElementSize for PID. MESSAGE (32) and the two ALARM
    ''' types (16, 20) follow the same rule.
    ''' </summary>
    Public Shared Function BuildPidStructureTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for PID structure arrays (40 bytes)
        sb.Append("&elem_size=40")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildMessageStructureTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for MESSAGE structure arrays (32 bytes)
        sb.Append("&elem_size=32")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildAlarmDigitalStructureTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for ALARM_DIGITAL structure arrays (16 bytes)
        sb.Append("&elem_size=16")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    Public Shared Function BuildAlarmAnalogStructureTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Dim sb As New StringBuilder()
        sb.Append(config.TagStringPrefix)

        ' Native ControlLogix format for ALARM_ANALOG structure arrays (20 bytes)
        sb.Append("&elem_size=20")
        sb.AppendFormat("&elem_count={0}", elementCount)
        sb.AppendFormat("&name={0}[{1}]", baseName, startIndex)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Enum values not listed fall back to 4. A new type added here also needs entries in
    ''' GetDataTypeString and the Micro800 size table, or those fall back to their own defaults.
    ''' </summary>
    Private Shared Function GetElementSize(dataType As PlcDataType) As Integer
        Select Case dataType
            Case PlcDataType.BOOL
                ' CRITICAL BUG FIX: BOOL elements are individually addressed as 1 byte each
                ' BOOL arrays read each element as individual 1-byte values, despite compact CIP storage
                Return 1
            Case PlcDataType.SINT
                Return 1
            Case PlcDataType.INT
                Return 2
            Case PlcDataType.DINT
                Return 4
            Case PlcDataType.LINT
                Return 8
            Case PlcDataType.REAL
                Return 4
            Case PlcDataType.LREAL
                Return 8
            Case PlcDataType.USINT
                Return 1
            Case PlcDataType.UINT
                Return 2
            Case PlcDataType.UDINT
                Return 4
            Case PlcDataType.ULINT
                Return 8
            Case PlcDataType.Byte_Type
                Return 1
            Case PlcDataType.WORD
                Return 2
            Case PlcDataType.DWORD
                Return 4
            Case PlcDataType.LWORD
                Return 8
            Case PlcDataType.TIMER
                Return 12  ' Timer structure (4 bytes DINT each): Control, Preset, Accumulator
            Case PlcDataType.COUNTER
                Return 12  ' Counter structure (4 bytes DINT each): Control, Preset, Accumulator
            Case PlcDataType.CONTROL
                Return 12  ' Control structure (4 bytes DINT each): Control, Length, Position
            Case PlcDataType.PID
                Return 40  ' PID structure (10 DINTs * 4 bytes = 40 bytes)
            Case PlcDataType.MESSAGE
                Return 32  ' MESSAGE structure (8 DINTs * 4 bytes = 32 bytes)
            Case PlcDataType.ALARM_DIGITAL
                Return 16  ' ALARM_DIGITAL structure (4 DINTs * 4 bytes = 16 bytes)
            Case PlcDataType.ALARM_ANALOG
                Return 20  ' ALARM_ANALOG structure (5 DINTs * 4 bytes = 20 bytes)
            Case PlcDataType.STR
                ' Only BuildBulkWriteTagString reaches this case, because the individual read and
                ' write builders return before calling GetElementSize for STR.
                Return 88  ' String structure (4-byte LEN + 82-byte DATA = 88 bytes total)
            Case Else
                Return 4  ' Default to DINT size
        End Select
    End Function

    ''' <summary>
    ''' Build MVCMD tag string for reading Byte arrays (USINT data type)
    ''' Format: &protocol=ab-eip&gateway=IP&cpu=LGX&elem_size=1&elem_count=COUNT&name=TAGNAME[START]
    ''' Used for API B prefix commands to read byte data from PLC
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="baseName">Tag base name (e.g., "ByteArray")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of byte elements to read</param>
    ''' <returns>MVCMD tag string for Byte array operations</returns>
    Public Shared Function BuildByteArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        ' Byte arrays produce the same string as USINT arrays. The Word, Dword and Lword wrappers
        ' below likewise reuse the UINT, UDINT and ULINT builders.
        Return BuildUsintArrayTagString(config, baseName, startIndex, elementCount)
    End Function

    ''' <summary>
    ''' Build MVCMD tag string for reading Word arrays (UINT data type)
    ''' Format: &protocol=ab-eip&gateway=IP&cpu=LGX&elem_size=2&elem_count=COUNT&name=TAGNAME[START]
    ''' Used for API W prefix commands to read word data from PLC
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="baseName">Tag base name (e.g., "WordArray")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of word elements to read</param>
    ''' <returns>MVCMD tag string for Word array operations</returns>
    Public Shared Function BuildWordArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Return BuildUintArrayTagString(config, baseName, startIndex, elementCount)
    End Function

    ''' <summary>
    ''' Build MVCMD tag string for reading DWORD arrays (UDINT data type)
    ''' Format: &protocol=ab-eip&gateway=IP&cpu=LGX&elem_size=4&elem_count=COUNT&name=TAGNAME[START]
    ''' Used for API D prefix commands to read dword data from PLC
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="baseName">Tag base name (e.g., "DwordArray")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of dword elements to read</param>
    ''' <returns>MVCMD tag string for DWORD array operations</returns>
    Public Shared Function BuildDwordArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Return BuildUdintArrayTagString(config, baseName, startIndex, elementCount)
    End Function

    ''' <summary>
    ''' Build MVCMD tag string for reading Lword arrays (ULINT data type)
    ''' Format: &protocol=ab-eip&gateway=IP&cpu=LGX&elem_size=8&elem_count=COUNT&name=TAGNAME[START]
    ''' Used for API L prefix commands to read lword data from PLC
    ''' </summary>
    ''' <param name="config">PLC connection configuration</param>
    ''' <param name="baseName">Tag base name (e.g., "LwordArray")</param>
    ''' <param name="startIndex">Starting array index</param>
    ''' <param name="elementCount">Number of lword elements to read</param>
    ''' <returns>MVCMD tag string for Lword array operations</returns>
    Public Shared Function BuildLwordArrayTagString(config As PlcConnectionConfig, baseName As String, startIndex As Integer, elementCount As Integer) As String
        Return BuildUlintArrayTagString(config, baseName, startIndex, elementCount)
    End Function

    ''' <summary>
    ''' Get EIP data type string for PLC communication
    ''' Maps internal data types to standard EIP type names
    ''' </summary>
    ''' <param name="dataType">Internal data type</param>
    ''' <returns>EIP data type string</returns>
    Public Shared Function GetDataTypeString(dataType As PlcDataType) As String
        ' Byte_Type, WORD, DWORD and LWORD map to the unsigned names, so the returned name alone
        ' cannot tell them apart. Values not listed become "DINT".
        Select Case dataType
            Case PlcDataType.BOOL
                Return "BOOL"
            Case PlcDataType.SINT
                Return "SINT"
            Case PlcDataType.INT
                Return "INT"
            Case PlcDataType.DINT
                Return "DINT"
            Case PlcDataType.LINT
                Return "LINT"
            Case PlcDataType.REAL
                Return "REAL"
            Case PlcDataType.LREAL
                Return "LREAL"
            Case PlcDataType.USINT
                Return "USINT"
            Case PlcDataType.UINT
                Return "UINT"
            Case PlcDataType.UDINT
                Return "UDINT"
            Case PlcDataType.ULINT
                Return "ULINT"
            Case PlcDataType.Byte_Type
                Return "USINT"  ' Map bidirectional Byte to unsigned 8-bit integer
            Case PlcDataType.WORD
                Return "UINT"   ' Map bidirectional WORD to unsigned 16-bit integer
            Case PlcDataType.DWORD
                Return "UDINT"  ' Map bidirectional DWORD to unsigned 32-bit integer
            Case PlcDataType.LWORD
                Return "ULINT"  ' Map bidirectional LWORD to unsigned 64-bit integer
            Case PlcDataType.TIMER
                Return "TIMER"    ' ControlLogix Timer structure (12 bytes)
            Case PlcDataType.COUNTER
                Return "COUNTER"  ' ControlLogix Counter structure (12 bytes)
            Case PlcDataType.CONTROL
                Return "CONTROL"  ' ControlLogix Control structure (12 bytes)
            Case PlcDataType.PID
                Return "PID"      ' ControlLogix PID structure (40 bytes)
            Case PlcDataType.MESSAGE
                Return "MESSAGE"  ' ControlLogix Message structure (32 bytes)
            Case PlcDataType.ALARM_DIGITAL
                Return "ALARM_DIGITAL"  ' ControlLogix Digital Alarm structure (16 bytes)
            Case PlcDataType.ALARM_ANALOG
                Return "ALARM_ANALOG"   ' ControlLogix Analog Alarm structure (20 bytes)
            Case PlcDataType.STR
                Return "STRING"         ' ControlLogix STRING structure (88 bytes - 4-byte length + 82-byte data)
            Case Else
                Return "DINT"  ' Default to DINT
        End Select
    End Function
End Class
