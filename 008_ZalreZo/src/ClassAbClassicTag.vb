''' <summary>
''' Holds one tag's settings as plain property pairs over private fields: name, address,
''' description, OPC data type, driver interface, poll rate and Logix data type. The parameterless
''' constructor leaves every string as Nothing and the poll rate at 0. The seven-argument
''' constructor assigns each value through its property setter. Its argument order differs from the
''' property order: the Logix data type comes last, after the poll rate. No setter checks its value,
''' so empty strings, Nothing or a zero or negative poll rate are stored exactly as given.
''' </summary>
Public Class ClassAbClassicTag
    Public Sub New()

    End Sub
    Public Sub New(ByVal NewTagName As String, ByVal NewAddress As String, ByVal NewDescription As String, ByVal NewOPCDataType As String, ByVal NewDriverInterface As String, ByVal NewPollRate As Double, NewABLogixDataType As String)
        TagName = NewTagName
        Address = NewAddress
        Description = NewDescription
        OPCDataType = NewOPCDataType
        DriverInterface = NewDriverInterface
        PollRate = NewPollRate
        AbLogixDataType = NewABLogixDataType
    End Sub
    Private m_OPCDataType As String
    Public Property OPCDataType() As String
        Get
            Return m_OPCDataType
        End Get
        Set(ByVal NewOPCDataType As String)
            m_OPCDataType = NewOPCDataType
        End Set
    End Property

    Private m_AblogixDataType As String
    Public Property AbLogixDataType() As String
        Get
            Return m_AblogixDataType
        End Get
        Set(ByVal NewAbLogixDataType As String)
            m_AblogixDataType = NewAbLogixDataType
        End Set
    End Property
    Private m_TagName As String
    Public Property TagName() As String
        Get
            Return m_TagName
        End Get
        Set(ByVal NewTagName As String)
            m_TagName = NewTagName
        End Set
    End Property
    Private m_DriverInterface As String
    Public Property DriverInterface() As String
        Get
            Return m_DriverInterface
        End Get
        Set(NewDriverInterface As String)
            m_DriverInterface = NewDriverInterface
        End Set
    End Property
    Private m_PollRate As Double
    Public Property PollRate() As Double
        Get
            Return m_PollRate
        End Get
        Set(NewPollRate As Double)
            m_PollRate = NewPollRate
        End Set
    End Property
    Private m_Address As String
    Public Property Address() As String
        Get
            Return m_Address
        End Get
        Set(NewAddres As String)
            m_Address = NewAddres
        End Set
    End Property
    Private m_Description As String
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(NewDescription As String)
            m_Description = NewDescription
        End Set
    End Property

End Class
