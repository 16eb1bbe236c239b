Imports System.Text

''' <summary>
''' Strongly typed PLC model information detected from CIP identity object.
''' </summary>
Public Class PlcModelInfo
    ''' <summary>ControlLogix model number (e.g., "1756-L85E")</summary>
    Public Property ModelNumber As String = "Unknown"

    ''' <summary>CIP Product Code (numeric code for specific product type)</summary>
    Public Property ProductCode As String = ""

    ''' <summary>Major firmware revision</summary>
    Public Property MajorRevision As Byte = 0

    ''' <summary>Minor firmware revision</summary>
    Public Property MinorRevision As Byte = 0

    ''' <summary>Serial number of the PLC</summary>
    Public Property SerialNumber As String = ""

    ''' <summary>Full product name from CIP identity</summary>
    Public Property ProductName As String = ""

    ''' <summary>Vendor name (should be "Rockwell Automation")</summary>
    Public Property Vendor As String = ""

    ''' <summary>Time when model was detected</summary>
    Public Property DetectionTime As DateTime = DateTime.UtcNow

    ''' <summary>How the model was detected (CIP identity object, or Failed)</summary>
    Public Property DetectionMethod As String = ""

    ''' <summary>Get the ControlLogix family based on model number pattern</summary>
    Public ReadOnly Property ModelFamily As ControlLogixFamily
        Get
            ' Each prefix picks out a different family, so the order of these checks does not
            ' change the result. Values such as "Unknown", "Unknown-42" or "Unknown-1756-L" match
            ' no prefix and give Unknown. StartsWith is case-sensitive, so a lower-case model
            ' number also gives Unknown.
            If ModelNumber.StartsWith("1756-L8") Then Return ControlLogixFamily.ControlLogix_5580_Series
            If ModelNumber.StartsWith("1756-L7") Then Return ControlLogixFamily.ControlLogix_5570_Series
            If ModelNumber.StartsWith("1756-L6") Then Return ControlLogixFamily.ControlLogix_5560_Series
            If ModelNumber.StartsWith("1756-L5") Then Return ControlLogixFamily.ControlLogix_5500_Series
            If ModelNumber.StartsWith("1769-L") Then Return ControlLogixFamily.CompactLogix_Legacy
            If ModelNumber.StartsWith("2080-") Then Return ControlLogixFamily.Micro800

            Return ControlLogixFamily.Unknown
        End Get
    End Property

    ''' <summary>True if this is a high-end ControlLogix 5570/5580 system</summary>
    Public ReadOnly Property IsHighEndModel As Boolean
        Get
            Dim family = ModelFamily
            ' This is the same pair of families that SupportsLargeForwardOpen accepts, so the two
            ' properties agree for every model.
            Return family = ControlLogixFamily.ControlLogix_5580_Series OrElse
                   family = ControlLogixFamily.ControlLogix_5570_Series
        End Get
    End Property

    ''' <summary>True if this family supports Large Forward Open (L7x/L8x series)</summary>
    Public ReadOnly Property SupportsLargeForwardOpen As Boolean
        Get
            Select Case ModelFamily
                Case ControlLogixFamily.ControlLogix_5570_Series,
                     ControlLogixFamily.ControlLogix_5580_Series
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"{ModelNumber} (Family: {ModelFamily}, LFO={SupportsLargeForwardOpen}, Rev: {MajorRevision}.{MinorRevision})"
    End Function
End Class

''' <summary>
''' Model-specific bulk transfer size limits optimized for different ControlLogix families.
''' </summary>
Public Class BulkSizeLimits
    ''' <summary>Maximum number of BOOL elements in a single bulk read/write</summary>
    Public Property MaxBools As Integer = 8

    ''' <summary>Maximum number of DINT elements in a single bulk read/write</summary>
    Public Property MaxDints As Integer = 25

    ''' <summary>Maximum number of REAL elements in a single bulk read/write</summary>
    Public Property MaxReals As Integer = 25

    ''' <summary>Maximum number of Individual tags per group</summary>
    Public Property MaxIndividual As Integer = 2

    ''' <summary>Maximum number of Timer/Counter tags per group</summary>
    Public Property MaxTimers As Integer = 8

    ''' <summary>Maximum number of concurrent Forward Open connections</summary>
    Public Property MaxConcurrency As Integer = 4

    ''' <summary>ControlLogix family these limits are optimized for</summary>
    Public Property ModelFamily As ControlLogixFamily = ControlLogixFamily.Unknown

    ''' <summary>Notes explaining the reasoning behind these limits</summary>
    Public Property ReasoningNotes As String = ""

    ''' <summary>
    ''' Get optimized bulk size limits for a specific ControlLogix family.
    ''' </summary>
    Public Shared Function GetOptimizedLimits(family As ControlLogixFamily) As BulkSizeLimits
        ' Unknown, the 5500 series and the class's default property values all carry the same
        ' limits. A new family added to the enum without its own Case therefore gets the smallest
        ' limits.
        Select Case family
            Case ControlLogixFamily.ControlLogix_5580_Series
                Return New BulkSizeLimits With {
                    .MaxBools = 64,
                    .MaxDints = 150,
                    .MaxReals = 150,
                    .MaxIndividual = 15,
                    .MaxTimers = 75,
                    .MaxConcurrency = 30,
                    .ModelFamily = family,
                    .ReasoningNotes = "5580 series: large CIP buffers, LFO supported, high-throughput"
                }

            Case ControlLogixFamily.ControlLogix_5570_Series
                Return New BulkSizeLimits With {
                    .MaxBools = 48,
                    .MaxDints = 125,
                    .MaxReals = 125,
                    .MaxIndividual = 10,
                    .MaxTimers = 50,
                    .MaxConcurrency = 20,
                    .ModelFamily = family,
                    .ReasoningNotes = "5570 series: good CIP handling, LFO supported"
                }

            Case ControlLogixFamily.ControlLogix_5560_Series
                Return New BulkSizeLimits With {
                    .MaxBools = 16,
                    .MaxDints = 40,
                    .MaxReals = 40,
                    .MaxIndividual = 12,
                    .MaxTimers = 15,
                    .MaxConcurrency = 8,
                    .ModelFamily = family,
                    .ReasoningNotes = "5560 series: no LFO, MSP cap 12 (observed limit ~16, hard fail at 20)"
                }

            Case ControlLogixFamily.ControlLogix_5500_Series
                Return New BulkSizeLimits With {
                    .MaxBools = 8,
                    .MaxDints = 25,
                    .MaxReals = 25,
                    .MaxIndividual = 2,
                    .MaxTimers = 8,
                    .MaxConcurrency = 4,
                    .ModelFamily = family,
                    .ReasoningNotes = "5500 series: oldest generation, very limited CIP buffer"
                }

            Case ControlLogixFamily.CompactLogix_Legacy
                Return New BulkSizeLimits With {
                    .MaxBools = 16,
                    .MaxDints = 50,
                    .MaxReals = 50,
                    .MaxIndividual = 3,
                    .MaxTimers = 15,
                    .MaxConcurrency = 8,
                    .ModelFamily = family,
                    .ReasoningNotes = "Legacy CompactLogix: conservative limits"
                }

            Case ControlLogixFamily.Micro800
                Return New BulkSizeLimits With {
                    .MaxBools = 32,
                    .MaxDints = 50,
                    .MaxReals = 50,
                    .MaxIndividual = 20,
                    .MaxTimers = 25,
                    .MaxConcurrency = 10,
                    .ModelFamily = family,
                    .ReasoningNotes = "Micro800: direct connection, conservative limits"
                }

            Case Else  ' ControlLogixFamily.Unknown
                Return New BulkSizeLimits With {
                    .MaxBools = 8,
                    .MaxDints = 25,
                    .MaxReals = 25,
                    .MaxIndividual = 2,
                    .MaxTimers = 8,
                    .MaxConcurrency = 4,
                    .ModelFamily = ControlLogixFamily.Unknown,
                    .ReasoningNotes = "Unknown PLC family — ultra-conservative until identity confirmed"
                }
        End Select
    End Function

    Public Overrides Function ToString() As String
        ' MaxIndividual and MaxTimers are not included in this text.
        Return $"Limits for {ModelFamily}: BOOL={MaxBools}, DINT={MaxDints}, REAL={MaxReals}, Concurrency={MaxConcurrency}"
    End Function
End Class

''' <summary>
''' Detects the actual ControlLogix model and firmware version by querying the CIP identity object.
''' </summary>
Public Class PlcModelDetector

    ''' <summary>
    ''' ModelDetected fires whenever the identity read returns status 0, even if parsing then fell
    ''' back to an Unknown model. DetectionFailed fires only when an exception reaches DetectModel.
    ''' </summary>
    Public Event ModelDetected(modelInfo As PlcModelInfo)
    Public Event DetectionFailed(reason As String)

    ''' <summary>
    ''' Query the PLC's CIP identity object to detect the actual ControlLogix model.
    ''' 
    ''' The CIP identity object contains:
    ''' - Product Code: Numeric identifier for the specific ControlLogix model
    ''' - Revision information: Firmware major/minor versions
    ''' - Serial number, product name, etc.
    ''' </summary>
    Public Function DetectModel(config As PlcConnectionConfig) As PlcModelInfo
        Try
            ' Construct identity tag string based on connection type
            Dim identityTagString As String = TagStringBuilder.BuildPlcIdentityTagString(config)

            ' Query the CIP identity object
            Using identityTag As New NativeTag(identityTagString)
                ' The read is blocking and uses a timeout argument of 5000. Only status 0 is
                ' treated as success below.
                Dim result As Integer = identityTag.ReadTag(5000)

                If result = LibPlcTagStatus.PLCTAG_STATUS_OK Then
                    ' Parse the CIP identity response
                    Dim modelInfo As PlcModelInfo = ParseIdentityResponse(identityTag)
                    ' Handlers run inside the Try. An exception thrown by a ModelDetected handler
                    ' is caught below, reported through DetectionFailed, and turns the result into
                    ' Unknown.
                    RaiseEvent ModelDetected(modelInfo)
                    Return modelInfo
                Else
                    ' Identity query failed - use conservative fallback
                    Dim fallbackInfo As PlcModelInfo = DetectModelFallback(config)
                    ' A non-zero status raises no event, so callers that only listen to events
                    ' never see this outcome.
                    Return fallbackInfo
                End If
            End Using
        Catch ex As Exception
            ' The exception message goes only into the event text. The returned info carries just
            ' a fixed reason.
            RaiseEvent DetectionFailed($"Model detection failed: {ex.Message}")
            Return CreateUnknownModelInfo("Detection exception occurred")
        End Try
    End Function

    ''' <summary>
    ''' Parse the CIP identity object response to extract model and revision information.
    ''' 
    ''' Offset  Size  Field
    ''' ------  ----  -----
    ''' 0       2     Vendor ID (16-bit)
    ''' 2       2     Device Type (16-bit) 
    ''' 4       2     Product Code (16-bit)
    ''' 6       1     Major Revision
    ''' 7       1     Minor Revision
    ''' 12      4     Serial Number (32-bit)
    ''' 16      ...   Product Name (string)
    ''' </summary>
    Private Function ParseIdentityResponse(identityTag As NativeTag) As PlcModelInfo
        Try
            Dim vendorId As Int16 = identityTag.GetInt16FromOffset(0)
            Dim deviceType As Int16 = identityTag.GetInt16FromOffset(2)
            ' The 16-bit code is signed, so a code above 32767 arrives negative and falls through
            ' to the product-name lookup.
            Dim productCode As Int16 = identityTag.GetInt16FromOffset(4)
            ' Four bytes are read at offset 6. The low byte is taken as the major revision and the
            ' next byte as the minor revision, matching the layout in the summary above.
            Dim majorRevision As Byte = CByte(identityTag.GetInt32FromOffset(6) And &HFF)
            Dim minorRevision As Byte = CByte((identityTag.GetInt32FromOffset(6) >> 8) And &HFF)

            ' Extract serial number (offset 12, 4 bytes)
            Dim serialNumber As String
            ' The serial is formatted as a signed Integer, so its text is decimal, not hex.
            Dim serialInt As Integer = identityTag.GetDINT(12)
            serialNumber = serialInt.ToString()

            ' Extract product name (from offset 16, up to offset 63)
            Dim productName As New StringBuilder()
            Try
                ' The upper bound keeps the loop within the reported buffer size and stops at
                ' offset 63. A buffer of 16 bytes or fewer skips the loop and leaves the name
                ' empty.
                Dim maxLen As Integer = Math.Min(63, identityTag.GetSize() - 1)
                For i As Integer = 16 To maxLen
                    ' One byte is taken from each 4-byte read, one character per offset. Near the
                    ' end of the buffer the read starts earlier and the wanted byte is shifted down.
                    Dim readOffset As Integer = Math.Min(i, identityTag.GetSize() - 4)
                    Dim byteVal As Byte = CByte((identityTag.GetInt32FromOffset(readOffset) >> ((i - readOffset) * 8)) And &HFF)
                    If byteVal = 0 Then Exit For ' Null-terminated string
                    ' Each byte becomes one character, with no multi-byte decoding.
                    productName.Append(Chr(byteVal))
                Next
            Catch
                ' Fallback if we can't read product name
            End Try

            ' Map product code to model number
            Dim modelNumber As String = MapProductCodeToModel(productCode, productName.ToString())

            ' Create model info
            Dim modelInfo As New PlcModelInfo With {
                .ModelNumber = modelNumber,
                .ProductCode = productCode.ToString(),
                .MajorRevision = majorRevision,
                .MinorRevision = minorRevision,
                .SerialNumber = serialNumber,
                .ProductName = productName.ToString().Trim(),
                .Vendor = "Rockwell Automation",
                .DetectionMethod = "CIP Identity Object"
            }
            Return modelInfo
        Catch ex As Exception
            ' Parsing failures are handled here and never reach DetectModel's Catch.
            ' DetectionFailed is not raised and ModelDetected still fires.
            Return CreateUnknownModelInfo($"Identity parsing failed: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Fallback model detection when identity object query fails.
    '''
    ''' NOTE: Do NOT use tag-discovery probing here.  A tag-listing probe
    ''' interferes with subsequently established UDP/CIP connections and causes
    ''' Error 1 (Generic) on the very first read after startup.  When identity
    ''' query fails we keep the conservative Unknown limits — they are safe for
    ''' every ControlLogix family including the smallest (L5x).
    ''' </summary>
    Private Function DetectModelFallback(config As PlcConnectionConfig) As PlcModelInfo
        ' Do NOT attempt any live tag probing to detect model — it conflicts with
        ' in-flight PLCTAG connections.  Return Unknown with conservative limits.
        Return CreateUnknownModelInfo("Identity query failed - conservative Unknown limits retained")
    End Function

    ''' <summary>
    ''' Map CIP Product Code to standard ControlLogix model number.
    ''' </summary>
    Private Function MapProductCodeToModel(productCode As Integer, productName As String) As String
        ' Known product codes take priority over the product name. The name is consulted only for
        ' codes not listed here.
        Select Case productCode
            ' ControlLogix 5570 series (L7x)
            Case 158 : Return "1756-L71"
            Case 159 : Return "1756-L72"
            Case 160 : Return "1756-L73"
            Case 161 : Return "1756-L74"
            Case 162 : Return "1756-L75"
            ' ControlLogix 5580 series (L8x)
            Case 166 : Return "1756-L81E"
            Case 167 : Return "1756-L82E"
            Case 168 : Return "1756-L83E"
            Case 169 : Return "1756-L84E"
            Case 170 : Return "1756-L85E"
            ' CompactLogix / others
            Case 55 : Return "1769-L30ER"
            Case 56 : Return "1769-L33ER"
            Case 57 : Return "1769-L36ERM"

            ' Generic fallbacks based on product name
            Case Else
                ' Contains is case-sensitive, and "1756-L" is checked before "1769-L".
                If Not String.IsNullOrEmpty(productName) Then
                    ' Try to extract model from product name
                    If productName.Contains("1756-L") Then
                        Return ExtractModelFromName(productName, "1756-L")
                    ElseIf productName.Contains("1769-L") Then
                        Return ExtractModelFromName(productName, "1769-L")
                    End If
                End If
                ' For example, code 42 with no recognisable name yields "Unknown-42", which
                ' ModelFamily classifies as Unknown.
                Return $"Unknown-{productCode}"
        End Select
    End Function

    ''' <summary>
    ''' Extract model number from product name string.
    ''' </summary>
    Private Function ExtractModelFromName(productName As String, prefix As String) As String
        Try
            Dim startIndex As Integer = productName.IndexOf(prefix)
            If startIndex >= 0 Then
                ' At most 10 characters are taken from the prefix onward, then everything except
                ' letters, digits and hyphens is removed. For example, a name with "1756-L61/B
                ' LOGIX5561" gives "1756-L61/B", then "1756-L61B", which ModelFamily maps to the
                ' 5560 series.
                Return System.Text.RegularExpressions.Regex.Replace(
                    productName.Substring(startIndex, Math.Min(10, productName.Length - startIndex)),
                    "[^a-zA-Z0-9\-]", "")
            End If
        Catch
            ' Fallback
        End Try
        ' This text does not start with any family prefix, so the model is classified as Unknown.
        Return $"Unknown-{prefix}"
    End Function

    ''' <summary>
    ''' Create a PlcModelInfo object for unknown/failed detection.
    ''' </summary>
    Private Function CreateUnknownModelInfo(reason As String) As PlcModelInfo
        ' A ModelNumber of "Unknown" makes ModelFamily return Unknown, which selects the most
        ' conservative limits in GetOptimizedLimits. DetectionTime keeps the moment this object
        ' was created.
        Return New PlcModelInfo With {
            .ModelNumber = "Unknown",
            .ProductCode = "Unknown",
            .MajorRevision = 0,
            .MinorRevision = 0,
            .SerialNumber = "Unknown",
            .ProductName = $"Detection failed: {reason}",
            .Vendor = "Unknown",
            .DetectionMethod = "Failed"
        }
    End Function

End Class
