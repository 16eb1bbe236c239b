''' <summary>
''' Event log message identifiers. Only the one the engine reports is named: the old BACnet
''' write path records it as the write-tags result when no BACnet driver is there to write.
''' </summary>
Friend Class ClassASEMEventLogMessage

    Friend Enum MessageID As Integer
        ''' <summary>Message OS-00018: the device is not connected.</summary>
        OS_00018_NotConnected = 18
    End Enum

End Class
