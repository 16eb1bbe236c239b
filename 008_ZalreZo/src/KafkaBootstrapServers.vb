Option Strict On
Option Explicit On

Imports System.Net

''' <summary>
''' Helpers for the "Bootstrap Servers" connection property of a Kafka service.
''' </summary>
''' <remarks>
''' The list is a comma separated list of broker addresses. Kafka brokers are addressed as
''' host:port, so the part after the last ":" is the port. A bracketed IPv6 literal such as
''' [::1]:9092 is accepted.
''' </remarks>
Module KafkaBootstrapServers

    ''' <summary>
    ''' Structured form of a bootstrap list: the entries that will be used, with a count
    ''' of the entries that were dropped.
    ''' </summary>
    ''' <remarks>
    ''' A rejected entry is rejected, not repaired; the entry is dropped and reported.
    ''' </remarks>
    Friend Structure BootstrapServersScreening
        ''' <summary>
        ''' The comma separated entries that passed address screening, already normalized
        ''' (surrounding whitespace trimmed, empty entries dropped). A rejected entry is dropped
        ''' exactly as if the user had removed it.
        ''' </summary>
        Friend Usable As String

        ''' <summary>
        ''' A description of what needs to change, naming every entry that was rejected, or an
        ''' empty string when the list is not empty and no entry was rejected.
        ''' </summary>
        Friend Detail As String

        ''' <summary>
        ''' The number of entries rejected as invalid broker addresses.
        ''' </summary>
        Friend RejectedCount As Integer
    End Structure

    ''' <summary>
    ''' Normalizes the value of a bootstrap servers string. An entry's internal whitespace is
    ''' preserved so the address check surfaces it by name.
    ''' </summary>
    Friend Function NormalizeBootstrapServers(ByVal bootstrapServers As String) As String
        ' Nothing is treated like an empty list, which ScreenBootstrapServers reports as empty.
        If bootstrapServers Is Nothing Then Return ""

        Dim localServers As New List(Of String)
        ' Only commas separate entries. Trimming and the empty-entry drop apply per entry, so "
        ' a:9092 , ,b:9092 " becomes "a:9092,b:9092".
        For Each entry In bootstrapServers.Split(","c)
            Dim trimmed As String = entry.Trim
            If trimmed <> "" Then
                localServers.Add(trimmed)
            End If
        Next

        Return String.Join(",", localServers)
    End Function

    ''' <summary>
    ''' Screens the bootstrap servers list on its own and reports the result as structured data.
    ''' </summary>
    ''' <remarks>
    ''' Each entry is checked as a broker address: an entry pasted with internal whitespace or
    ''' carrying stray punctuation gets a specific explanation rather than being stripped away
    ''' silently. Usable is the list with every rejected entry dropped.
    ''' </remarks>
    Friend Function ScreenBootstrapServers(ByVal bootstrapServers As String) As BootstrapServersScreening
        Dim localResult As New BootstrapServersScreening
        localResult.Usable = ""
        localResult.Detail = ""
        localResult.RejectedCount = 0

        Dim localNormalized As String = NormalizeBootstrapServers(bootstrapServers)
        ' An empty list returns a Detail with RejectedCount 0 and Usable empty, so RejectedCount
        ' alone does not show that the list is usable.
        If localNormalized = "" Then
            localResult.Detail = "Bootstrap Servers is empty. Set at least one broker address, for example broker1.example.com:9092."
            Return localResult
        End If

        Dim localUsableEntries As New List(Of String)
        Dim localRejectedEntries As New List(Of String)
        Dim localRejectedReasons As New List(Of String)
        ' Entries keep their order and duplicates are kept. Each entry is checked on its own.
        For Each localEntry In localNormalized.Split(","c)
            Dim localReject As String = DescribeBadEntry(localEntry)
            If localReject = "" Then
                localUsableEntries.Add(localEntry)
            Else
                localRejectedEntries.Add(localEntry)
                localRejectedReasons.Add(localReject)
            End If
        Next

        ' Usable keeps the order of the accepted entries. "a:9092,b c:9092,d:9092" gives
        ' "a:9092,d:9092".
        localResult.Usable = String.Join(",", localUsableEntries)
        localResult.RejectedCount = localRejectedEntries.Count

        ' With no rejections, Detail stays empty.
        If localRejectedEntries.Count = 0 Then
            Return localResult
        End If

        'Name every rejected entry together with its reason.
        Dim localDetail As New Text.StringBuilder
        If localRejectedEntries.Count = 1 Then
            localDetail.Append(String.Format("Bootstrap Servers entry ""{0}"" is not a valid broker address: {1}", localRejectedEntries(0), localRejectedReasons(0)))
        Else
            localDetail.Append(String.Format("Bootstrap Servers has {0} entries that are not valid broker addresses:", localRejectedEntries.Count))
            For x = 0 To (localRejectedEntries.Count - 1)
                localDetail.Append(String.Format(" ""{0}"" -- {1}", localRejectedEntries(x), localRejectedReasons(x)))
            Next
        End If

        ' The closing sentence depends on whether any address survives, so Detail says whether a
        ' connection is still possible.
        If localUsableEntries.Count = 0 Then
            If localRejectedEntries.Count = 1 Then
                localDetail.Append(" It was the only entry in the list, so there is no address left to connect to.")
            Else
                localDetail.Append(" No entry in the list is usable, so there is no address left to connect to.")
            End If
        Else
            Dim localCount As String = If(localRejectedEntries.Count = 1, "it", "them")
            Dim localRemaining As String = If(localUsableEntries.Count = 1, "the remaining address", "the remaining addresses")
            localDetail.Append(String.Format(" FENREVEL removed {0} from the list before connecting; the connection uses {1}: {2}.", localCount, localRemaining, localResult.Usable))
        End If

        localResult.Detail = localDetail.ToString
        Return localResult
    End Function

    ''' <summary>
    ''' Returns the description of what is wrong with the bootstrap servers list, or an empty
    ''' string when there is nothing to report.
    ''' </summary>
    Friend Function ValidateBootstrapServers(ByVal bootstrapServers As String) As String
        ' Empty only when the list has at least one entry and none is rejected.
        Return ScreenBootstrapServers(bootstrapServers).Detail
    End Function

    ''' <summary>
    ''' Returns one sentence for every entry in the bootstrap servers list that is not a valid
    ''' broker address.
    ''' </summary>
    ''' <remarks>
    ''' A Kafka broker address is host or host:port. A scheme:// prefix is skipped; paths,
    ''' query strings, fragments, and user info are rejected.
    ''' </remarks>
    Friend Function DescribeBadEntries(ByVal bootstrapServers As String) As List(Of String)
        Dim localReasons As New List(Of String)

        For Each localEntry In NormalizeBootstrapServers(bootstrapServers).Split(","c)
            ' NormalizeBootstrapServers leaves no empty entries, except that an empty result
            ' splits into a single "" entry, which is skipped here.
            If localEntry = "" Then Continue For
            Dim localMessage As String = DescribeBadEntry(localEntry)
            If localMessage <> "" Then
                localReasons.Add(String.Format("Bootstrap Servers entry ""{0}"" is not a valid broker address: {1} ", localEntry, localMessage) & "It is dropped from the list when the driver connects, so only the other entries are used as seeds.")
            End If
        Next

        Return localReasons
    End Function

    ''' <summary>
    ''' Returns the reason a single bootstrap servers entry is not a valid broker address, or an
    ''' empty string when the entry has a valid host or host:port address.
    ''' </summary>
    Private Function DescribeBadEntry(ByVal entry As String) As String
        'An entry with internal whitespace is rejected, never repaired, and each character
        'that breaks the address is named so it can be fixed in the list.
        For Each localCharacter In entry
            ' Characters are checked before any structure, and the first bad character decides the
            ' message. A plain space is tested before Char.IsWhiteSpace so it gets its own
            ' wording.
            If localCharacter = " "c Then Return "it contains a space."
            If Char.IsWhiteSpace(localCharacter) Then Return "it contains a tab or other whitespace character."
            ' Tabs and line breaks are whitespace and stop at the check above. Only control
            ' characters that are not whitespace reach this one.
            If Char.IsControl(localCharacter) Then Return "it contains a control character, which usually means a line break was pasted into the field."
            ' Everything past this loop is ASCII, so Char.IsLetterOrDigit below accepts only ASCII
            ' letters and digits.
            If AscW(localCharacter) > 127 Then Return String.Format("it contains the non-ASCII character ""{0}"", which usually means a smart quote or a full-width punctuation mark was pasted. An international domain name has to be entered in its punycode (xn--) form.", localCharacter)
        Next

        ' These checks run before the scheme is cut off, so they apply to the whole entry.
        If entry.Contains(";") Then Return "it contains "";"". Separate multiple broker addresses with commas."
        If entry.Contains("""") OrElse entry.Contains("'") Then Return "it contains a quote character."
        If entry.Contains("\") Then Return "it contains a backslash. Kafka brokers are addressed as host:port, not as a file or UNC path."

        'URL components. A scheme:// prefix is skipped; a path, user info, query string or
        'fragment is rejected, with the reason for each class of component named.
        Dim working As String = entry

        Dim schemeIndex As Integer = working.IndexOf("://", StringComparison.Ordinal)
        If schemeIndex >= 0 Then
            If schemeIndex = 0 Then Return "it starts with ""://"" and names no protocol."
            working = working.Substring(schemeIndex + 3)
            If working = "" Then Return "it is a protocol prefix with no host."
        End If
        ' These checks see only the part after any scheme.
        If working.Contains("/") Then Return "it contains a path. Kafka brokers are addressed as host:port, not as URLs."
        If working.Contains("@") Then Return "it contains ""@"". Credentials belong in the SASL Username and SASL Password properties, not in the broker address."
        If working.Contains("?") Then Return "it contains ""?"". A query string is part of a URL; Kafka brokers are addressed as host:port."
        If working.Contains("#") Then Return "it contains ""#"". A fragment is part of a URL; Kafka brokers are addressed as host:port."

        'Split the entry into host and port. A bracketed IPv6 literal carries its port after the
        'closing bracket. Anything unbracketed is host:port with the port after the last ":".
        Dim localHost As String = ""
        Dim localPort As String = ""
        Dim localHasPort As Boolean = False
        Dim localIsIPv6 As Boolean = False

        ' "[::1]:9092" gives host "::1" and port "9092". "[::1]" gives no port.
        If working.StartsWith("[", StringComparison.Ordinal) Then
            localIsIPv6 = True
            Dim localBracketClose As Integer = working.IndexOf("]"c)
            If localBracketClose < 0 Then Return "it opens an IPv6 literal with ""["" that is never closed with ""]""."
            ' "[]" leaves an empty host, which is rejected below.
            localHost = working.Substring(1, localBracketClose - 1)
            Dim localRemainder As String = working.Substring(localBracketClose + 1)
            If localRemainder <> "" Then
                If Not localRemainder.StartsWith(":", StringComparison.Ordinal) Then Return "it has trailing characters after the IPv6 literal."
                localHasPort = True
                localPort = localRemainder.Substring(1)
            End If
        Else
            Dim localColonIndex As Integer = working.LastIndexOf(":"c)
            If localColonIndex < 0 Then
                localHost = working
            Else
                ' More than one colon outside brackets is taken as an unbracketed IPv6 address, so
                ' "a:b:9092" and "::1" both get this message.
                If working.IndexOf(":"c) <> localColonIndex Then
                    Return "an IPv6 address must be enclosed in square brackets, for example [::1]:9092."
                End If
                localHasPort = True
                localHost = working.Substring(0, localColonIndex)
                localPort = working.Substring(localColonIndex + 1)
            End If
        End If

        ' ":9092" is rejected here.
        If localHost = "" Then Return "it has no host."

        'Check the host, then the port. A port, when given, must be a number in 1-65535;
        'an entry without a port is accepted.
        If localIsIPv6 Then
            Dim localAddress As IPAddress = Nothing
            If Not IPAddress.TryParse(localHost, localAddress) Then
                Return String.Format("""{0}"" is not a valid IPv6 address.", localHost)
            End If
        Else
            ' Host names and dotted IPv4 text share these rules, and a digits-and-dots host is not
            ' checked as an IPv4 address. A trailing dot and underscores are accepted.
            If localHost.StartsWith(".", StringComparison.Ordinal) Then Return String.Format("the host name ""{0}"" starts with a dot.", localHost)
            If localHost.Contains("..") Then Return String.Format("the host name ""{0}"" has an empty label (two dots in a row).", localHost)
            For Each localHostCharacter In localHost
                If Not Char.IsLetterOrDigit(localHostCharacter) AndAlso localHostCharacter <> "."c AndAlso localHostCharacter <> "-"c AndAlso localHostCharacter <> "_"c Then
                    Return String.Format("the host name ""{0}"" contains the character ""{1}"", which is not valid in a host name or an IP address.", localHost, localHostCharacter)
                End If
            Next
            For Each localHostLabel In localHost.Split("."c)
                If localHostLabel.StartsWith("-", StringComparison.Ordinal) OrElse localHostLabel.EndsWith("-", StringComparison.Ordinal) Then
                    Return String.Format("the host name ""{0}"" has a part that starts or ends with a hyphen.", localHost)
                End If
            Next
        End If

        ' "broker:" is rejected, while "broker" with no colon is accepted without a port.
        If localHasPort AndAlso localPort = "" Then Return "it ends with "":"" and names no port."
        If localPort <> "" Then
            For Each localPortCharacter In localPort
                If localPortCharacter < "0"c OrElse localPortCharacter > "9"c Then
                    Return String.Format("the port ""{0}"" is not a number.", localPort)
                End If
            Next
            ' Checked before parsing, so a long digit string gets the range message instead of
            ' reaching Integer.TryParse. "123456" is rejected here. Leading zeros pass, so "09092"
            ' is port 9092.
            If localPort.Length > 5 Then Return String.Format("the port ""{0}"" is outside the valid range 1-65535.", localPort)
            Dim localPortNumber As Integer
            If Not Integer.TryParse(localPort, localPortNumber) Then
                Return String.Format("the port ""{0}"" is not a number.", localPort)
            End If
            ' "0" and "65536" both end here.
            If localPortNumber < 1 OrElse localPortNumber > 65535 Then Return String.Format("the port {0} is outside the valid range 1-65535.", localPortNumber)
        End If

        Return ""
    End Function

End Module
