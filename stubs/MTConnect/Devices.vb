' Stands in for the device model of the MTConnect.NET library (MTConnect.Devices): the devices,
' components and data items of an agent's probe (MTConnectDevices) document, read from its XML.

Imports System.Globalization

Namespace MTConnect.Devices

    Public Enum DataItemCategory
        CONDITION
        [EVENT]
        SAMPLE
    End Enum

    Public Enum DataItemStatistic
        NONE
        AVERAGE
        KURTOSIS
        MAXIMUM
        MEDIAN
        MINIMUM
        MODE
        RANGE
        ROOT_MEAN_SQUARE
        STANDARD_DEVIATION
    End Enum

    Public Enum DataItemRepresentation
        VALUE
        DATA_SET
        DISCRETE
        TABLE
        TIME_SERIES
    End Enum

    Public Enum DataItemCoordinateSystem
        MACHINE
        WORK
    End Enum

    Public Interface IDataItem
        ReadOnly Property Category As DataItemCategory
        ReadOnly Property Id As String
        ReadOnly Property Name As String
        ReadOnly Property Type As String
        ReadOnly Property SubType As String
        ReadOnly Property Units As String
        ReadOnly Property NativeUnits As String
        ReadOnly Property Statistic As DataItemStatistic
        ReadOnly Property Representation As DataItemRepresentation
        ReadOnly Property NativeScale As Double
        ReadOnly Property SignificantDigits As Integer
        ReadOnly Property SampleRate As Double
        ReadOnly Property CoordinateSystem As DataItemCoordinateSystem
    End Interface

    Public Interface IComponent
        ReadOnly Property Id As String
        ReadOnly Property Name As String
        ReadOnly Property DataItems As IEnumerable(Of IDataItem)
        ReadOnly Property Components As IEnumerable(Of IComponent)
    End Interface

    Public Interface IDevice
        Inherits IComponent
        ReadOnly Property Uuid As String
    End Interface

    Public Interface IDevicesResponseDocument
        ReadOnly Property Devices As IEnumerable(Of IDevice)
    End Interface

    Friend Class DataItem
        Implements IDataItem

        Public Property Category As DataItemCategory Implements IDataItem.Category
        Public Property Id As String Implements IDataItem.Id
        Public Property Name As String Implements IDataItem.Name
        Public Property Type As String Implements IDataItem.Type
        Public Property SubType As String Implements IDataItem.SubType
        Public Property Units As String Implements IDataItem.Units
        Public Property NativeUnits As String Implements IDataItem.NativeUnits
        Public Property Statistic As DataItemStatistic Implements IDataItem.Statistic
        Public Property Representation As DataItemRepresentation Implements IDataItem.Representation
        Public Property NativeScale As Double Implements IDataItem.NativeScale
        Public Property SignificantDigits As Integer Implements IDataItem.SignificantDigits
        Public Property SampleRate As Double Implements IDataItem.SampleRate
        Public Property CoordinateSystem As DataItemCoordinateSystem Implements IDataItem.CoordinateSystem
    End Class

    Friend Class Component
        Implements IDevice

        Public Property Id As String Implements IComponent.Id
        Public Property Name As String Implements IComponent.Name
        Public Property Uuid As String Implements IDevice.Uuid
        Public ReadOnly Property DataItemList As New List(Of IDataItem)
        Public ReadOnly Property ComponentList As New List(Of IComponent)

        Public ReadOnly Property DataItems As IEnumerable(Of IDataItem) Implements IComponent.DataItems
            Get
                Return DataItemList
            End Get
        End Property

        Public ReadOnly Property Components As IEnumerable(Of IComponent) Implements IComponent.Components
            Get
                Return ComponentList
            End Get
        End Property
    End Class

    Friend Class DevicesResponseDocument
        Implements IDevicesResponseDocument

        Public ReadOnly Property DeviceList As New List(Of IDevice)

        Public ReadOnly Property Devices As IEnumerable(Of IDevice) Implements IDevicesResponseDocument.Devices
            Get
                Return DeviceList
            End Get
        End Property

        ''' <summary>Reads an MTConnectDevices document (any version; namespaces ignored).</summary>
        Public Shared Function Parse(root As XElement) As DevicesResponseDocument
            Dim doc As New DevicesResponseDocument()
            Dim devices = root.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Devices")
            If devices Is Nothing Then Return doc
            For Each d In devices.Elements()
                ' Device and, from version 2, Agent are the devices an agent reports.
                doc.DeviceList.Add(ReadComponent(d))
            Next
            Return doc
        End Function

        ''' <summary>
        ''' The element's own name (Device, Agent, Axes, Controller and so on) is not kept, so
        ''' components of different kinds look alike in this stub, while the library's components
        ''' report it as their Type.
        ''' </summary>
        Private Shared Function ReadComponent(e As XElement) As Component
            Dim c As New Component() With {
                .Id = Attr(e, "id"),
                .Name = If(Attr(e, "name"), Attr(e, "id")),
                .Uuid = Attr(e, "uuid")}
            For Each child In e.Elements()
                ' Only DataItems and Components children are read; Description, Configuration,
                ' Compositions, References and the like are skipped here, unlike the library,
                ' which reads them into the component.
                Select Case child.Name.LocalName
                    Case "DataItems"
                        For Each di In child.Elements().Where(Function(x) x.Name.LocalName = "DataItem")
                            c.DataItemList.Add(ReadDataItem(di))
                        Next
                    Case "Components"
                        For Each subComponent In child.Elements()
                            c.ComponentList.Add(ReadComponent(subComponent))
                        Next
                End Select
            Next
            Return c
        End Function

        Private Shared Function ReadDataItem(e As XElement) As DataItem
            Return New DataItem() With {
                .Category = EnumOf(Of DataItemCategory)(Attr(e, "category"), DataItemCategory.EVENT),
                .Id = Attr(e, "id"),
                .Name = Attr(e, "name"),
                .Type = Attr(e, "type"),
                .SubType = Attr(e, "subType"),
                .Units = Attr(e, "units"),
                .NativeUnits = Attr(e, "nativeUnits"),
                .Statistic = EnumOf(Of DataItemStatistic)(Attr(e, "statistic"), DataItemStatistic.NONE),
                .Representation = EnumOf(Of DataItemRepresentation)(Attr(e, "representation"), DataItemRepresentation.VALUE),
                .NativeScale = Number(Attr(e, "nativeScale")),
                .SignificantDigits = CInt(Number(Attr(e, "significantDigits"))),
                .SampleRate = Number(Attr(e, "sampleRate")),
                .CoordinateSystem = EnumOf(Of DataItemCoordinateSystem)(Attr(e, "coordinateSystem"), DataItemCoordinateSystem.MACHINE)}
        End Function

        Friend Shared Function Attr(e As XElement, name As String) As String
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, Nothing, a.Value)
        End Function

        Private Shared Function EnumOf(Of T As Structure)(text As String, fallback As T) As T
            Dim value As T
            If text IsNot Nothing AndAlso [Enum].TryParse(text, True, value) Then Return value
            Return fallback
        End Function

        Private Shared Function Number(text As String) As Double
            Dim d As Double
            If text IsNot Nothing AndAlso Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function
    End Class

End Namespace
