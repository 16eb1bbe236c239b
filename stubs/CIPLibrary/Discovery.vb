' Stands in for CIPLibrary's device discovery (PLCDiscovery, PLCDevice, PLCHelpers). No network: a scan finds no
' device, so callers keep their default (not standalone).
Namespace CIPLibrary

    Public Class PLCDevice
        Public Property ProductName As String = ""
        Public Property DeviceType As Integer
        Public Property DeviceTypeDescription As String = ""
        Public Property ProductCode As Integer
        Public Property Revision As String = ""
        Public Property VendorID As Integer
    End Class

    Public Class PLCDiscovery
        Public Property UnicastTimeout As Integer
        Public Property ReceiveTimeout As Integer

        ''' <summary>Nothing: no device answers here.</summary>
        Public Function ScanSingleIP(ipAddress As String) As PLCDevice
            Return Nothing
        End Function
    End Class

    Public Module PLCHelpers
        ''' <summary>A standalone CompactLogix (1769-L24ER) lacks properties such as FirmwareVersion and
        ''' MaxIOConnections.</summary>
        Public Function IsStandaloneDevice(device As PLCDevice) As Boolean
            Return device IsNot Nothing AndAlso If(device.ProductName, "").Contains("1769-L24ER")
        End Function
    End Module

End Namespace
