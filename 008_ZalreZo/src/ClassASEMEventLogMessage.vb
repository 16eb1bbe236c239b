''' <summary>
''' Event log message identifiers. Only the one the engine reports is named: the old BACnet
''' write path records it as the write-tags result when no BACnet driver is there to write, so
''' its value is the write result for a source that is offline (23, as BACnetWriteOutcome.Offline
''' and ObixServerWrites.ReasonOf read it).
''' </summary>
Friend Class ClassASEMEventLogMessage

    Friend Enum MessageID As Integer
        ''' <summary>Message OS-00018: the device is not connected.</summary>
        OS_00018_NotConnected = 23
    End Enum

End Class
