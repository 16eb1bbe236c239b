''' <summary>
''' Carries one logged reading: a parameter path, its value, a Boolean quality flag and a timestamp.
''' The constructor sets all four, and read-only properties expose them, so they cannot be
''' reassigned afterwards.
''' </summary>
Public Class ClassLogDataSource
    Private m_ParameterPath As String
    ''' <summary>
    ''' Typed as Object so any kind of reading fits; it is stored and returned as given, without
    ''' conversion.
    ''' </summary>
    Private m_Value As Object
    Private m_Quality As Boolean
    Private m_TimeStamp As DateTime
    Public Sub New(ByVal ParameterPath As String, ByVal Value As Object, ByVal Quality As Boolean, ByVal TimeStamp As DateTime)
        m_ParameterPath = ParameterPath
        m_Value = Value
        m_Quality = Quality
        m_TimeStamp = TimeStamp
    End Sub

    Public ReadOnly Property ParameterPath As String
        Get
            Return m_ParameterPath
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            Return m_Value
        End Get
    End Property
    Public ReadOnly Property Quality As Boolean
        Get
            Return m_Quality
        End Get
    End Property

    Public ReadOnly Property TimeStamp As DateTime
        Get
            Return m_TimeStamp
        End Get
    End Property
End Class
