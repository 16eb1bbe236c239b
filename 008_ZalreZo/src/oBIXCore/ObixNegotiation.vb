' Maps HTTP content types and Accept headers to an oBIX encoding, either XML or JSON.
' FromContentType checks a body's declared type against two fixed type lists. ChooseResponse
' splits the Accept header into media ranges with ParseAccept, then asks Rate for the best
' specificity and quality each list reaches. Higher quality wins, equal quality goes to the more
' specific match, and a full tie goes to XML. Both public functions read the same lists, so adding
' a type changes body classification and negotiation together.
Imports System.Globalization

Namespace oBIXCore
Public Module ObixNegotiation

    ''' <summary>
    ''' Type and Subtype are stored lowercased, and Quality starts at 1.0 unless a q parameter
    ''' replaces it.
    ''' </summary>
    Private Structure MediaRange
        Public Type As String, Subtype As String, Quality As Double
    End Structure

    Private ReadOnly XmlTypes As String() =
        {"text/xml", "application/xml", "application/obix+xml"}
    Private ReadOnly JsonTypes As String() =
        {"application/json"}

    ''' <summary>
    ''' Parameters after the first semicolon are dropped and the type is compared lowercased, so
    ''' "Application/JSON; charset=utf-8" gives Json. Blank or unlisted types give Nothing.
    ''' </summary>
    Public Function FromContentType(contentType As String) As ObixEncoding?
        If String.IsNullOrWhiteSpace(contentType) Then Return Nothing
        Dim semicolon As Integer = contentType.IndexOf(";"c)
        Dim media As String = If(semicolon < 0, contentType, contentType.Substring(0, semicolon)) _
                       .Trim().ToLowerInvariant()
        ' Array.IndexOf compares exactly, which is why media was lowercased first.
        If Array.IndexOf(XmlTypes, media) >= 0 Then Return ObixEncoding.Xml
        If Array.IndexOf(JsonTypes, media) >= 0 Then Return ObixEncoding.Json
        Return Nothing
    End Function

    ''' <summary>
    ''' A missing Accept header, or one with no usable range, yields XML. Nothing means neither
    ''' encoding is acceptable, and JSON is only considered when jsonAllowed is set.
    ''' </summary>
    Public Function ChooseResponse(accept As String, jsonAllowed As Boolean) As ObixEncoding?
        If String.IsNullOrWhiteSpace(accept) Then Return ObixEncoding.Xml
        Dim ranges As List(Of MediaRange) = ParseAccept(accept)
        If ranges.Count = 0 Then Return ObixEncoding.Xml

        Dim xmlSpecificity As Integer, xmlQuality As Double
        Rate(ranges, XmlTypes, xmlSpecificity, xmlQuality)
        Dim jsonSpecificity As Integer, jsonQuality As Double
        Rate(ranges, JsonTypes, jsonSpecificity, jsonQuality)
        ' A specificity of -1 means no range matched, while quality 0 means a matching range
        ' explicitly refused the type.
        Dim xmlAccepted As Boolean = (xmlSpecificity >= 0 AndAlso xmlQuality > 0.0)

        ' JSON is out when it is disallowed, unmatched or refused, so only XML's acceptability
        ' decides.
        If Not (jsonAllowed AndAlso jsonSpecificity >= 0 AndAlso jsonQuality > 0.0) Then
            If Not xmlAccepted Then Return Nothing
            Return ObixEncoding.Xml
        End If
        If Not xmlAccepted Then Return ObixEncoding.Json
        If jsonQuality > xmlQuality OrElse
           (jsonQuality = xmlQuality AndAlso jsonSpecificity > xmlSpecificity) Then Return ObixEncoding.Json
        Return ObixEncoding.Xml
    End Function

    Private Function ParseAccept(accept As String) As List(Of MediaRange)
        Dim ranges As New List(Of MediaRange)
        For Each field As String In accept.Split(","c)
            Dim parts As String() = field.Split(";"c)
            Dim media As String = parts(0).Trim().ToLowerInvariant()
            Dim slash As Integer = media.IndexOf("/"c)
            ' Skips fields with an empty type, an empty subtype or more than one slash, such as
            ' "/xml", "text/" or "a/b/c".
            If slash <= 0 OrElse slash = media.Length - 1 OrElse media.IndexOf("/"c, slash + 1) >= 0 Then Continue For

            Dim range As New MediaRange With {
                .Type = media.Substring(0, slash),
                .Subtype = media.Substring(slash + 1),
                .Quality = 1.0
            }
            If range.Type = "*" AndAlso range.Subtype <> "*" Then Continue For

            Dim properlyQualified As Boolean = True
            For i As Integer = 1 To parts.Length - 1
                Dim parameter As String = parts(i).Trim()
                Dim equals As Integer = parameter.IndexOf("="c)
                ' Parameters other than q, such as charset, and parameters without "=" leave the
                ' range untouched.
                If equals < 0 OrElse Not String.Equals(parameter.Substring(0, equals).Trim(),
                                                       "q", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim quality As Double
                ' AllowDecimalPoint admits no sign, so a negative or empty q fails to parse. That
                ' range, or one with q above 1, is dropped whole rather than read as q=0. A later
                ' q overrides an earlier one.
                If Not Double.TryParse(parameter.Substring(equals + 1).Trim(),
                                       NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, quality) OrElse
                   quality > 1.0 Then
                    properlyQualified = False
                    Exit For
                End If
                range.Quality = quality
            Next
            If properlyQualified Then ranges.Add(range)
        Next
        Return ranges
    End Function

    ''' <summary>
    ''' For each type in the list, finds the most specific matching range and keeps the highest q
    ''' among ranges of that specificity. Across types it keeps the highest q, then the highest
    ''' specificity, and the earlier type on a full tie. Outputs stay -1 and 0 when no range
    ''' matches.
    ''' </summary>
    Private Sub Rate(ranges As List(Of MediaRange), types As String(),
                     ByRef specificity As Integer, ByRef quality As Double)
        specificity = -1
        quality = 0.0
        For Each mediaType As String In types
            Dim typeSpecificity As Integer = -1, typeQuality As Double = 0.0
            Dim slash As Integer = mediaType.IndexOf("/"c)
            For Each range As MediaRange In ranges
                Dim typeMatch As Boolean = False, subtypeMatch As Boolean = False
                If range.Type = "*" Then
                    typeMatch = True
                    subtypeMatch = True
                ElseIf range.Type = mediaType.Substring(0, slash) Then
                    typeMatch = True
                    If range.Subtype = "*" Then
                        subtypeMatch = True
                    ElseIf range.Subtype = mediaType.Substring(slash + 1) Then
                        subtypeMatch = True
                    End If
                End If

                Dim matchSpecificity As Integer
                If typeMatch AndAlso subtypeMatch Then
                    If range.Type = "*" Then
                        matchSpecificity = 0
                    ElseIf range.Subtype = "*" Then
                        matchSpecificity = 1
                    Else
                        matchSpecificity = 2
                    End If
                Else
                    Continue For
                End If

                If matchSpecificity > typeSpecificity Then
                    typeSpecificity = matchSpecificity
                    typeQuality = range.Quality
                ElseIf matchSpecificity = typeSpecificity Then
                    typeQuality = Math.Max(typeQuality, range.Quality)
                End If
            Next
            ' The first matching type is always taken, and a later one replaces it only on higher
            ' quality, or on equal quality with greater specificity.
            If typeSpecificity >= 0 AndAlso (specificity < 0 OrElse typeQuality > quality OrElse
               (typeQuality = quality AndAlso typeSpecificity > specificity)) Then
                specificity = typeSpecificity
                quality = typeQuality
            End If
        Next
    End Sub

End Module
End Namespace
