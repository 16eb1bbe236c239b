Option Strict Off
Option Explicit On

Namespace BACnetDriver

    ' Delivers a COV notification to the driver.
    Public Delegate Sub BACnetCovHandler(notification As BACnetCovNotification)

End Namespace
