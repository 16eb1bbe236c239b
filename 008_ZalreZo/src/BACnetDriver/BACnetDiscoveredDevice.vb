Namespace BACnetDriver

''' <summary>
''' Plain data for one discovered device. Its string properties start as empty strings, not Nothing.
''' </summary>
Public NotInheritable Class BACnetDiscoveredDevice

    ''' <summary>
    ''' The device instance number
    ''' </summary>
    Public Property DeviceInstance As UInteger

    ''' <summary>
    ''' The address on which the device is reachable
    ''' </summary>
    ''' 
    Public Property Address As String = ""

    ''' <summary>
    ''' The VendorID number
    ''' </summary>
    ''' 
    Public Property VendorId As UInteger

    ''' <summary>
    ''' The Object Name (Text)
    ''' </summary>
    ''' 
    Public Property ObjectName As String = ""

    ''' <summary>
    ''' The Model Name (Text)
    ''' </summary>
    ''' 
    Public Property ModelName As String = ""

End Class

End Namespace
