' Declares a callback that reports a device instance and whether it is online.
Option Strict Off
Option Explicit On

Namespace BACnetDriver

    Public Delegate Sub BACnetDeviceOnlineChangedHandler(deviceInstance As UInteger, online As Boolean)

End Namespace
