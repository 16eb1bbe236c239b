' Declares the callback type for IAmReceived, which carries the replying device's address and
' instance number.
Option Strict Off
Option Explicit On

Imports System.IO.BACnet

Namespace BACnetDriver

    Public Delegate Sub BACnetIAmHandler(address As BacnetAddress, deviceInstance As UInteger)

End Namespace
