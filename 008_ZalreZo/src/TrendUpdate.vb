''' <summary>
''' Holds plain data for trend retrieval. ClassTrendValues carries a result message, first and last
''' times as doubles, nested lists of string data values and double timestamps, and a maximum count,
''' all as writable fields that start empty or zero. ClassSecureGetTrend_Parameters bundles four
''' strings set by its constructor, which stay writable afterwards. ClassTrendData wraps an object
''' array, described as samples by tags, together with a node, a host name and a UTC flag. All of
''' these are read-only properties, but the array reference itself is handed out, so callers can
''' change its elements.
''' </summary>
Friend Class ClassTrendValues
    Friend ResultMsg As String = ""
    Friend FirstTime As Double = 0
    Friend LastTime As Double = 0
    Friend Data As New List(Of List(Of String))
    Friend DateTimes As New List(Of List(Of Double))
    Friend MaxCount As Integer = 0
End Class

Friend Class ClassSecureGetTrend_Parameters
    Friend GUID As String
    Friend Parameter As String
    Friend TagName As String
    Friend ReferenceGroup As String
    Public Sub New(NewGUID As String, NewParameter As String, NewTagName As String, NewReferenceGroup As String)
        GUID = NewGUID
        Parameter = NewParameter
        TagName = NewTagName
        ReferenceGroup = NewReferenceGroup
    End Sub
End Class

Friend Class ClassTrendData
    Private m_trendData() As Object 'Number of samples x Number of Tags
    Private m_NetworkNode As String
    Private m_RemoteSCADAHostName As String
    Private m_TimeStampIsUTC As Boolean

    Sub New(trenddata() As Object, NetworkNode As String, RemoteSCADAHostName As String, TimeStampIsUTC As Boolean)
        m_trendData = trenddata
        m_NetworkNode = NetworkNode
        m_RemoteSCADAHostName = RemoteSCADAHostName
        m_TimeStampIsUTC = TimeStampIsUTC
    End Sub

    Public ReadOnly Property TrendData As Object()
        Get
            Return m_trendData
        End Get
    End Property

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

    Public ReadOnly Property TimeStampIsUTC As Boolean
        Get
            Return m_TimeStampIsUTC
        End Get
    End Property
End Class
