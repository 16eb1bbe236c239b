''' <summary>
''' Holds, for one network node and remote SCADA host pair, which pens of a trend display get their
''' values from that source. It also keeps bookkeeping state: the last matching index, the last
''' update time, a license mode and a failure flag. AllDataUpdate takes a raw trend-data object
''' array and reads from it the pen count and the listed tag names. For each listed tag it searches
''' the supplied Pen array for a pen whose TagPath resolves to the same node, host and short tag.
''' GetNetworkNodeAndRemoteSCADAHostAndTagFromTag resolves each TagPath, and AllDataUpdate uses only
''' its ByRef outputs; the matching positions are exposed through PenIndexes.
''' </summary>
Friend Class ClassTrendNetworkNodeInfo
    Private m_NetworkNode As String
    Private m_RemoteSCADAHostName As String
    ''' <summary>
    ''' Starts as an empty array, so PenIndexes returns zero entries rather than Nothing until
    ''' AllDataUpdate has run.
    ''' </summary>
    Private m_PenIndexes() As Integer = New Integer() {}
    Private m_LastMatchingIndex As Integer
    ''' <summary>
    ''' Initialised to the construction time, so a new instance counts as just updated.
    ''' </summary>
    Private m_LastUpdateTrendDateTime As Date = Now
    Private m_LicenseMode As Integer
    Private m_Failure As Boolean = False

    Public ReadOnly Property NetworkNode As String
        Get
            Return m_NetworkNode
        End Get
    End Property

    Public ReadOnly Property RemoteSCADAHostName As String
        Get
            Return m_RemoteSCADAHostName
        End Get
    End Property

    Public ReadOnly Property PenIndexes() As Integer()
        Get
            Return m_PenIndexes
        End Get
    End Property

    Public Property LastUpdateTrendDateTime() As Date
        Get
            Return m_LastUpdateTrendDateTime
        End Get
        Set(ByVal value As Date)
            m_LastUpdateTrendDateTime = value
        End Set
    End Property

    Public Property LastMatchingIndex() As Integer
        Get
            Return m_LastMatchingIndex
        End Get
        Set(ByVal value As Integer)
            m_LastMatchingIndex = value
        End Set
    End Property

    Public Property LicenseMode() As Integer
        Get
            Return m_LicenseMode
        End Get
        Set(ByVal value As Integer)
            m_LicenseMode = value
        End Set
    End Property

    Public Property Failure() As Boolean
        Get
            Return m_Failure
        End Get
        Set(ByVal value As Boolean)
            m_Failure = value
        End Set
    End Property

    Public Sub New(ByVal NetworkNode As String, ByVal RemoteSCADAHostName As String)
        m_NetworkNode = NetworkNode
        m_RemoteSCADAHostName = RemoteSCADAHostName
    End Sub

    Friend Sub AllDataUpdate(ByVal trendData() As Object, ByVal Pens() As Pen)
        Try
            Dim intFirstPointOfTagNames As Integer
            If CType(trendData(2), Integer) = 3 Then 'it is protobuf type of data
                'protobuf doesn't use time stamp nor number of pegs!!
                intFirstPointOfTagNames = 12
            Else
                intFirstPointOfTagNames = 11
            End If
            ' Element 1 of the data array is kept as the matching index and element 4 is the pen
            ' count; the tag names start at the offset chosen above.
            m_LastMatchingIndex = CType(trendData(1), Integer)
            Dim intNumOfPens As Integer = CType(trendData(4), Integer)

            ' The array is rebuilt on each call; a pen count of 0 gives an empty array and the
            ' loop below does not run.
            ReDim m_PenIndexes(intNumOfPens - 1)

            ' Tag i is read at offset plus i; for example, with protobuf data and three pens the
            ' names are at elements 12, 13 and 14.
            For i As Integer = 0 To m_PenIndexes.GetLength(0) - 1
                Dim intIndexInPensArray As Integer = 0
                Dim intSavedPenIndex As Integer = 0

                Dim localPen As Pen
                For Each localPen In Pens
                    ' The counter is bumped before the comparison, so stored positions are
                    ' 1-based: a match on the first pen stores 1, and 0 stays in the slot when no
                    ' pen matches.
                    intIndexInPensArray += 1

                    Dim localNetworkNode As String
                    Dim localRemoteSCADAHost As String
                    Dim localTagName As String

                    GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(localPen.TagPath, localNetworkNode, localRemoteSCADAHost, localTagName)

                    ' A pen counts only if both its node and its remote host equal this
                    ' instance's; a tag without a RemoteSCADAHosting part yields an empty host, so
                    ' it matches only an instance built with an empty host name.
                    If localNetworkNode = m_NetworkNode And localRemoteSCADAHost = m_RemoteSCADAHostName Then
                        If localTagName = CType(trendData(intFirstPointOfTagNames + i), String) Then
                            intSavedPenIndex = intIndexInPensArray
                            ' Stops at the first matching pen, so if two pens resolve to the same
                            ' tag only the earlier one is recorded.
                            Exit For
                        End If
                    End If
                Next
                m_PenIndexes(i) = intSavedPenIndex
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Example: \\NODE1\RemoteSCADAHosting.HOST.Tag1 splits on backslashes into empty, empty, NODE1
    ''' and the rest, which gives node NODE1. The leading 7 characters \\NODE1\ are removed and the
    ''' 19-character marker is cut off. The host becomes HOST, the short tag becomes Tag1, and the
    ''' return value is NODE1.RemoteSCADAHost.HOST.
    ''' </summary>
    Private Function GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(ByVal TagName As String, ByRef NetworkNodeName As String, ByRef RemoteSCADAHostingName As String, ByRef ShortTagName As String) As String
        Try
            Dim copyTagName As String = TagName
            Dim intBlindSpot As Integer
            ' Paths that do not begin with two backslashes are treated as localhost and keep their
            ' full text for the marker search. A string shorter than two characters makes
            ' Substring throw, and the catch then returns an empty string.
            If copyTagName.Substring(0, 2) = "\\" Then
                Dim myArray() As String = copyTagName.Split("\")
                If myArray.GetLength(0) > 2 Then
                    NetworkNodeName = myArray(2)
                    intBlindSpot = 3 + NetworkNodeName.Length
                Else
                    intBlindSpot = 0
                    NetworkNodeName = "localhost"
                End If
            Else
                intBlindSpot = 0
                NetworkNodeName = "localhost"
            End If
            copyTagName = copyTagName.Remove(0, intBlindSpot)
            Dim intIndexOfEndOfRemoteSCADA As Integer = copyTagName.IndexOf("RemoteSCADAHosting.")
            If intIndexOfEndOfRemoteSCADA > -1 Then
                copyTagName = copyTagName.Remove(0, intIndexOfEndOfRemoteSCADA + 19)
                ' The text after the marker must contain a dot; the first segment is the host and
                ' everything after the first dot is the short tag, so HOST.Area.Tag1 gives host
                ' HOST and tag Area.Tag1.
                Dim splitTagNameMyArray() As String = copyTagName.Split(".")
                If splitTagNameMyArray.GetLength(0) > 1 Then
                    RemoteSCADAHostingName = splitTagNameMyArray(0)
                    ShortTagName = copyTagName.Remove(0, RemoteSCADAHostingName.Length + 1)
                Else
                    RemoteSCADAHostingName = ""
                    NetworkNodeName = ""
                    ShortTagName = ""
                    Return ""
                End If
            Else
                RemoteSCADAHostingName = ""
                ShortTagName = copyTagName
            End If
            ' Any path that leaves an empty short tag clears all three outputs and returns an
            ' empty string.
            If ShortTagName = "" Then
                RemoteSCADAHostingName = ""
                NetworkNodeName = ""
                ShortTagName = ""
                Return ""
            Else
                Return NetworkNodeName & ".RemoteSCADAHost." & RemoteSCADAHostingName
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function


End Class
