' Stands in for the AutomatedSolutions ASComm (ASCommStd) AB Legacy channel (PLC-5, SLC 500, MicroLogix): channel,
' device, group and item over the in-memory tag store of Common.vb; no network.
Namespace AutomatedSolutions.ASCommStd.AB.Legacy

    Public Enum Model
        PLC5
        SLC
        MicroLogix1000
    End Enum

    Public Class Device
        Inherits DeviceBase(Of Group)

        Public Sub New(routePath As String, model As Model)
            Me.RoutePath = routePath
            Me.Model = model
        End Sub

        Public Property Model As Model
    End Class

    Public Class Group
        Inherits GroupBase(Of Item)

        Public Sub New(active As Boolean, updateRate As Integer)
            MyBase.New(active, updateRate)
        End Sub
    End Class

    Public Class Item
        Inherits ItemBase

        Public Sub New(label As String, hwTagName As String)
            Me.New(label, hwTagName, 1)
        End Sub

        Public Sub New(label As String, hwTagName As String, elements As Integer)
            MyBase.New(label, hwTagName, elements)
        End Sub

        ''' <summary>The type follows the data-table address: a bit (B3:0/5) is Boolean, F float, L long, ST string,
        ''' every other file (N, B, T, C, R, S, I, O) a 16-bit word.</summary>
        Protected Overrides ReadOnly Property ValueType As Type
            Get
                Dim address As String = If(HWTagName, "").Trim().ToUpperInvariant()
                If address.Contains("/") Then Return GetType(Boolean)
                If address.StartsWith("ST") Then Return GetType(String)
                If address.StartsWith("F") Then Return GetType(Single)
                If address.StartsWith("L") Then Return GetType(Integer)
                Return GetType(Short)
            End Get
        End Property
    End Class

End Namespace

Namespace AutomatedSolutions.ASCommStd.AB.Legacy.Net

    Public Enum Driver
        CLX_GW
        CSP
        EIP
        ENI
    End Enum

    Public Class Channel
        Inherits ChannelBase(Of Device)

        ''' <summary>The transport does not matter to a device held in memory.</summary>
        Public Sub New(driver As Driver)
        End Sub
    End Class

End Namespace
