' Declares a callback that receives one BACnet device instance number.
Option Strict Off
Option Explicit On

Namespace BACnetDriver

    Public Delegate Sub BACnetDeviceAnnouncedHandler(deviceInstance As UInteger)

End Namespace
