''' <summary>
''' Holds one tag reading: the identifier, the value, the time it was taken and a quality flag. It
''' is the element type of the arrays returned by SyncRead and carried by the AsyncReadCallback
''' event. The parameterless constructor leaves every field at its default, and the properties set
''' the fields after creation. The four-argument constructor fills all of them in one call.
''' </summary>
Public Class ClassTagValue
    Dim m_TagId As String
    ''' <summary>
    ''' Because the type is Object, a reading can hold any type, and numeric readings are boxed.
    ''' </summary>
    Dim m_Value As Object
    ''' <summary>
    ''' The parameterless constructor leaves this at Date's default, DateTime.MinValue, until
    ''' TimeStamp is set.
    ''' </summary>
    Dim m_TimeStamp As Date
    ''' <summary>
    ''' The parameterless constructor leaves this False until Quality is set.
    ''' </summary>
    Dim m_Quality As Boolean

    ''' <summary>
    ''' Tag Identification String
    ''' </summary>
    Public Property TagId() As String
        Get
            Return m_TagId
        End Get
        Set(ByVal Value As String)
            m_TagId = Value
        End Set
    End Property

    ''' <summary>
    ''' Tag value
    ''' </summary>
    Public Property Value() As Object
        Get
            Return m_Value
        End Get
        Set(ByVal Value As Object)
            m_Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Tag reading timestamp
    ''' </summary>
    Public Property TimeStamp() As Date
        Get
            Return m_TimeStamp
        End Get
        Set(ByVal Value As Date)
            m_TimeStamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Tag reading Quality
    ''' </summary>
    Public Property Quality() As Boolean
        Get
            Return m_Quality
        End Get
        Set(ByVal Value As Boolean)
            m_Quality = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize the ClassTagValue object
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal newTagId As String, ByVal newValue As Object, ByVal newTimeStamp As Date, ByVal newQuality As Boolean)
        m_TagId = newTagId
        m_Value = newValue
        m_TimeStamp = newTimeStamp
        m_Quality = newQuality
    End Sub

End Class
