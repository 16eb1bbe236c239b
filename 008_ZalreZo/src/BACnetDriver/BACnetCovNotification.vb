Imports System.Collections.Generic
Imports System.IO.BACnet

Namespace BACnetDriver

    ''' <summary>
    ''' One decoded COV subscriber notification: the parse result of a
    ''' COV notification request.
    ''' </summary>
    Public NotInheritable Class BACnetCovNotification

        ''' <summary>
        ''' This is a plain holder with no checks. Reference properties stay Nothing and numbers
        ''' stay 0 until the parser sets them.
        ''' </summary>
        Public Property Address As BacnetAddress
        Public Property SubscriberProcessId As UInteger
        Public Property DeviceInstance As UInteger
        Public Property ObjectId As BacnetObjectId
        Public Property TimeRemaining As UInteger
        Public Property Values As IList(Of BacnetPropertyValue)

    End Class

End Namespace
