''' <summary>
''' Contract for a driver channel: update its interface info, write a value, shut down.
''' </summary>
Friend Interface IDriverChannel
    Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo As Object())
    Sub WriteValue(DriverSpecificInfo As Object())
    Sub Shutdown()
End Interface
