''' <summary>
''' Declares the members a derived class must supply: a name and configuration list, default driver
''' and tag property lists, adding and removing tags, connecting and disconnecting, synchronous
''' reads and writes. Configuration travels as lists of ClassProperty, and the shared GetPropValue
''' reads one value out of such a list by name. The two events carry error state and asynchronously
''' read ClassTagValue arrays to subscribers.
''' </summary>
Public MustInherit Class BaseClass

    Public ReadOnly Version As Integer = 1

    ''' <summary>
    ''' Properties of the Driver
    ''' </summary>
    Public MustOverride Property DriverName() As String
    Public MustOverride Property DriverConfig() As List(Of ClassProperty)
    Public MustOverride Function GetDefaultDriverConfig() As List(Of ClassProperty)
    Public MustOverride Function GetDefaultTagConfig() As List(Of ClassProperty)
    ''' <summary>
    ''' Each array element is a whole List of ClassProperty, so a single call can carry the settings
    ''' of several tags.
    ''' </summary>
    Public MustOverride Sub AddTags(ByVal Tags() As List(Of ClassProperty))
    Public MustOverride Sub RemoveTags(ByVal Tags() As String)
    Public MustOverride Sub Connect()
    Public MustOverride Function Disconnect() As Boolean

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Public Shared Function GetPropValue(Props As List(Of ClassProperty), PropName As String) As Object
        ' A missing name and a stored value of Nothing both return Nothing. A Nothing list also
        ' returns Nothing, because the exception from Find is caught. For example, a list holding
        ' "Port" with the value 502 returns 502 for "Port" and Nothing for "Host".
        Try
            Dim foundProp As New ClassProperty
            foundProp = Props.Find(Function(y) y.PropName = PropName)
            If foundProp Is Nothing Then Return Nothing

            Return foundProp.PropValue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Public MustOverride Function SyncRead(ByVal Tags() As List(Of ClassProperty)) As ClassTagValue()
    Public MustOverride Sub WriteValues(ByVal TagIDs() As String, Values() As Object, ByVal TagProperties() As List(Of ClassProperty))
    ''' <summary>
    ''' Visual Basic lets only the declaring class raise an event, so subclasses cannot RaiseEvent
    ''' these directly.
    ''' </summary>
    Public Event UpdateSystemError(ErrorIsActive As Boolean, Category As String, MessageID As Integer, Message As String)
    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Public Event AsyncReadCallback(ResponseTag() As ClassTagValue)

End Class
