''' <summary>
''' Bundles the chart settings (rates, x-axis, CSV export, custom history selection) into one
''' object, along with an array of pens, and relays change notices from the four settings objects
''' through its own single PropertyChanged event. The constructor creates each settings object and
''' subscribes to it directly. Each property setter unsubscribes from the old instance before
''' subscribing to the new one, so only the current instance is forwarded. Property names are
''' relayed unchanged, so listeners tell changes apart by the name string alone. Pens are not
''' observed, and replacing them raises nothing.
''' </summary>
Friend Class ClassChartParameters

    Public Event PropertyChanged(propertyName As String)

    Private m_ChartRates As ChartRates
    Friend Property ChartRates As ChartRates
        Get
            Return m_ChartRates
        End Get
        Set
            ' Removing the handler first means a discarded instance stops forwarding. It also
            ' means that assigning the same instance again leaves exactly one subscription
            ' (remove, then add) instead of two, which would relay every change twice.
            If m_ChartRates IsNot Nothing Then RemoveHandler m_ChartRates.PropertyChanged, AddressOf m_ChartRates_PropertyChanged
            m_ChartRates = Value
            If m_ChartRates IsNot Nothing Then AddHandler m_ChartRates.PropertyChanged, AddressOf m_ChartRates_PropertyChanged
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so a fresh instance can be looped over without
    ''' a null check.
    ''' </summary>
    Private m_PensArray() As Pen = {} 'Local variable to hold the pens
    Friend Property Pens As Pen()
        Get
            Return m_PensArray
        End Get
        Set(value As Pen())
            Try
                m_PensArray = value
            Catch ex As Exception
                m_PensArray = {}
            End Try
        End Set
    End Property

    Private m_XAxis As XAxis
    Friend Property XAxis As XAxis
        Get
            Return m_XAxis
        End Get
        Set(value As XAxis)
            ' Same detach-then-attach pattern as ChartRates. The handler name is used as declared.
            If m_XAxis IsNot Nothing Then RemoveHandler m_XAxis.PropertyChanged, AddressOf m_XAxis_PropertyChagned
            m_XAxis = value
            If m_XAxis IsNot Nothing Then AddHandler m_XAxis.PropertyChanged, AddressOf m_XAxis_PropertyChagned
        End Set
    End Property

    Private m_DataGrid As CSVFileExport
    Friend Property DataGrid As CSVFileExport
        Get
            Return m_DataGrid
        End Get
        Set(value As CSVFileExport)
            ' Same detach-then-attach pattern. CSVFileExport never raises PropertyChanged itself,
            ' so nothing reaches listeners through this subscription.
            If m_DataGrid IsNot Nothing Then RemoveHandler m_DataGrid.PropertyChanged, AddressOf m_DataGrid_PropertyChanged
            m_DataGrid = value
            If m_DataGrid IsNot Nothing Then AddHandler m_DataGrid.PropertyChanged, AddressOf m_DataGrid_PropertyChanged
        End Set
    End Property

    Private m_CustomHistorySelect As CustomHistorySelect
    Friend Property CustomHistorySelect As CustomHistorySelect
        Get
            Return m_CustomHistorySelect
        End Get
        Set(value As CustomHistorySelect)
            If m_CustomHistorySelect IsNot Nothing Then RemoveHandler m_CustomHistorySelect.PropertyChanged, AddressOf m_CustomHistorySelect_PropertyChanged
            m_CustomHistorySelect = value
            If m_CustomHistorySelect IsNot Nothing Then AddHandler m_CustomHistorySelect.PropertyChanged, AddressOf m_CustomHistorySelect_PropertyChanged
        End Set
    End Property


    ''' <summary>
    ''' Subscribes to the fields directly instead of going through the setters. The fields are still
    ''' Nothing here, so there is no old handler to remove.
    ''' </summary>
    Sub New()
        m_ChartRates = New ChartRates
        AddHandler m_ChartRates.PropertyChanged, AddressOf m_ChartRates_PropertyChanged
        m_XAxis = New XAxis
        AddHandler m_XAxis.PropertyChanged, AddressOf m_XAxis_PropertyChagned
        m_DataGrid = New CSVFileExport
        AddHandler m_DataGrid.PropertyChanged, AddressOf m_DataGrid_PropertyChanged
        m_CustomHistorySelect = New CustomHistorySelect
        AddHandler m_CustomHistorySelect.PropertyChanged, AddressOf m_CustomHistorySelect_PropertyChanged
    End Sub

    ''' <summary>
    ''' Each relay passes the inner name through without a source prefix. Listeners see, for
    ''' example, "SampleRate" exactly as ChartRates raised it.
    ''' </summary>
    Private Sub m_ChartRates_PropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(propertyName)
    End Sub
    Private Sub m_XAxis_PropertyChagned(propertyName As String)
        RaiseEvent PropertyChanged(propertyName)
    End Sub
    Private Sub m_DataGrid_PropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(propertyName)
    End Sub
    Private Sub m_CustomHistorySelect_PropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(propertyName)
    End Sub

End Class

''' <summary>
''' Holds three timing values, marked in the comments as seconds. Each setter clamps the value to a
''' floor, stores it, and raises PropertyChanged only when the stored value actually changes.
''' </summary>
Public Class ChartRates
    Public Event PropertyChanged(propertyName As String)

    Private m_SampleRate As Double = 1
    Friend Property SampleRate As Double 'Sec
        Get
            Return m_SampleRate
        End Get
        Set(value As Double) 'Sec
            ' Clamps to a tiny positive floor. Setting 0 or -5 stores 0.0000001.
            If value < 0.0000001 Then value = 0.0000001
            Dim Changed As Boolean = False
            ' The comparison runs after clamping. If the rate is already 0.0000001, setting 0
            ' clamps to that same value, so no event is raised.
            If value <> m_SampleRate Then Changed = True
            m_SampleRate = value
            If Changed Then RaiseEvent PropertyChanged("SampleRate")
        End Set
    End Property

    Private m_TimeFrame As Double = 600
    Friend Property TimeFrame As Double 'Sec
        Get
            Return m_TimeFrame
        End Get
        Set(value As Double) 'Sec
            ' Same floor as SampleRate. Setting 0 stores 0.0000001, and the event fires only if
            ' the clamped value differs from the stored one.
            If value < 0.0000001 Then value = 0.0000001
            Dim Changed As Boolean = False
            If value <> m_TimeFrame Then Changed = True
            m_TimeFrame = value
            If Changed Then RaiseEvent PropertyChanged("TimeFrame")
        End Set
    End Property

    Private m_UpdateRate As Double = 1
    Friend Property UpdateRate As Double
        Get
            Return m_UpdateRate
        End Get
        Set(value As Double) 'Sec
            ' The floor here is 0.01, much higher than the other two. Setting 0.001 stores 0.01.
            If value < 0.01 Then value = 0.01
            Dim Changed As Boolean = value <> m_UpdateRate
            m_UpdateRate = value
            If Changed Then
                RaiseEvent PropertyChanged("UpdateRate")
            End If
        End Set
    End Property

    Sub New()

    End Sub
End Class

''' <summary>
''' Describes the chart's horizontal axis: either date/time or sample count, with a format string
''' for each mode and a local-time flag. Setters raise PropertyChanged only on a real change.
''' </summary>
Public Class XAxis
    Public Event PropertyChanged(propertyName As String)

    Public Enum AxisTypes
        DateAndTime
        Samples
    End Enum


    Private m_AxisType As AxisTypes = AxisTypes.DateAndTime
    Friend Property AxisType As AxisTypes
        Get
            Return m_AxisType
        End Get
        Set(value As AxisTypes)
            Dim Changed As Boolean = value <> m_AxisType
            m_AxisType = value
            If Changed Then RaiseEvent PropertyChanged("AxisType")
        End Set
    End Property

    ''' <summary>
    ''' A .NET custom date/time format with millisecond precision and a 24-hour clock.
    ''' </summary>
    Private m_DateTimeFormat As String = "MM/dd/yyyy HH:mm:ss.fff"
    Friend Property DateTimeFormat As String
        Get
            Return m_DateTimeFormat
        End Get
        Set(value As String)
            Dim Changed As Boolean = value <> m_DateTimeFormat
            m_DateTimeFormat = value
            ' The event name is "XAxisDateTimeFormat", not the property name, so listeners must
            ' match on that string.
            If Changed Then RaiseEvent PropertyChanged("XAxisDateTimeFormat")
        End Set
    End Property

    Private m_DateAndTimeAsLocal As Boolean = False
    Friend Property DateAndTimeAsLocal As Boolean
        Get
            Return m_DateAndTimeAsLocal
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = value <> m_DateAndTimeAsLocal
            m_DateAndTimeAsLocal = value
            If Changed Then RaiseEvent PropertyChanged("DateAndTimeAsLocal")
        End Set
    End Property

    Private m_NumberOfSamples As Integer = 3600
    Friend Property NumberOfSamples As Integer
        Get
            Return m_NumberOfSamples
        End Get
        Set(value As Integer)
            ' At least one sample is kept. Setting 0 or -10 stores 1.
            If value < 1 Then value = 1
            Dim Changed As Boolean = value <> m_NumberOfSamples
            m_NumberOfSamples = value
            If Changed Then RaiseEvent PropertyChanged("NumberOfSamples")
        End Set
    End Property

    ''' <summary>
    ''' A .NET numeric format string. "0" shows samples as whole numbers with no decimals.
    ''' </summary>
    Private m_FormatForSamplesType As String = "0"
    Friend Property FormatForSamplesType As String
        Get
            Return m_FormatForSamplesType
        End Get
        Set(value As String)
            Dim Changed As Boolean = value <> m_FormatForSamplesType
            m_FormatForSamplesType = value
            If Changed Then RaiseEvent PropertyChanged("FormatForSamplesType")
        End Set
    End Property

    Sub New()

    End Sub
End Class

''' <summary>
''' Holds the separator used for CSV export. Commas are the default.
''' </summary>
Public Class CSVFileExport
    Public Event PropertyChanged(propertyName As String)

    Private m_CSVSeperatorCharacter As String = ","
    Friend Property CSVSeperatorCharacter As String
        Get
            Return m_CSVSeperatorCharacter
        End Get
        Set(value As String)
            ' Stores the value without raising PropertyChanged, so changes here are not relayed to
            ' ClassChartParameters listeners.
            m_CSVSeperatorCharacter = value
        End Set
    End Property

    Sub New()

    End Sub
End Class

''' <summary>
''' Holds the options for custom history retrieval. The field list is exposed through a property
''' that never returns an empty array, and also through a raw getter/setter pair.
''' </summary>
Public Class CustomHistorySelect
    Public Event PropertyChanged(propertyName As String)


    Private m_CustomHistoryEnable As Boolean = False
    Friend Property CustomHistoryEnable As Boolean
        Get
            Return m_CustomHistoryEnable
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = value <> m_CustomHistoryEnable
            m_CustomHistoryEnable = value
            If Changed Then RaiseEvent PropertyChanged("CustomHistoryEnable")
        End Set
    End Property

    Private m_CustomHistoryIncludeDateTime As Boolean = True
    Friend Property CustomHistoryIncludeDateTime As Boolean
        Get
            Return m_CustomHistoryIncludeDateTime
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = value <> m_CustomHistoryIncludeDateTime
            m_CustomHistoryIncludeDateTime = value
            If Changed Then RaiseEvent PropertyChanged("CustomHistoryIncludeDateTime")
        End Set
    End Property

    Private m_CustomHistoryFieldsArray() As CustomHistoryField = {}      'Local variable to hold the custom history fields
    Friend Property CustomHistoryFields As CustomHistoryField()
        Get
            ' An empty list is presented as one placeholder field with Description "Fake", built
            ' anew on each read. Callers such as editors therefore always receive at least one
            ' element.
            If m_CustomHistoryFieldsArray.GetLength(0) = 0 Then Return {New CustomHistoryField With {.Description = "Fake"}}
            Return m_CustomHistoryFieldsArray
        End Get
        Set(value As CustomHistoryField())
            ' The setter undoes the placeholder. A one-element array whose description is "Fake"
            ' clears storage to empty, so an empty list survives a get-then-set round trip
            ' unchanged. The value must not be Nothing, because GetLength is called on it.
            Dim DoneFake = False
            If value.GetLength(0) = 1 Then
                If value(0).Description = "Fake" Then
                    m_CustomHistoryFieldsArray = {}
                    DoneFake = True
                End If
            End If
            If Not DoneFake Then m_CustomHistoryFieldsArray = value
            ' Raised on every assignment, even when the contents are unchanged.
            RaiseEvent PropertyChanged("CustomHistoryFields")
        End Set
    End Property
    ''' <summary>
    ''' Raw pair that bypasses the placeholder logic. The setter stores any array as given and
    ''' always raises the event, and the getter may return an empty array.
    ''' </summary>
    Friend Sub SetCustomHistoryFields(Value() As CustomHistoryField)
        m_CustomHistoryFieldsArray = Value
        RaiseEvent PropertyChanged("CustomHistoryFields")
    End Sub
    Friend Function GetCustomHistoryFields() As CustomHistoryField()
        Return m_CustomHistoryFieldsArray
    End Function

    ''' <summary>
    ''' Defaults to False. The event fires only when the value flips.
    ''' </summary>
    Private m_ReturnAllData As Boolean 'local variable for return all data possible given time frame and number of sampels in window
    Friend Property ReturnAllData As Boolean
        Get
            Return m_ReturnAllData
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = False
            If m_ReturnAllData <> value Then Changed = True
            m_ReturnAllData = value
            If Changed Then RaiseEvent PropertyChanged("ReturnAllData")
        End Set
    End Property


    Sub New()

    End Sub
End Class
