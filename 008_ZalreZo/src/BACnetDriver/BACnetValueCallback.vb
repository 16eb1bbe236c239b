Option Strict Off
Option Explicit On

Imports System.IO.BACnet

Namespace BACnetDriver

    ' Brings the values read, their time stamp and quality to the driver.
    Public Delegate Sub BACnetValueCallback(rawValueReturned() As Object, timeStamp As DateTime, quality As Boolean)

End Namespace
