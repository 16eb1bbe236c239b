' Holds a polled BACnet tag's address, polling interval in seconds and target type.
Imports System

Namespace BACnetDriver
Public NotInheritable Class BACnetPolledTag
    Public Property Address As BACnetTagAddress
    Public Property PollingRateSeconds As Double
    Public Property TargetType As BACnetTargetType
End Class

End Namespace
