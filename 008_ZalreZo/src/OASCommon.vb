''' <summary>
''' Codes the engine shares with its clients. OASStatusReturnValues are write-tags results
''' (ModuleCommon_Utils.SetWriteTagsResult), the same numbers the drivers write directly: 0 when
''' the write went through, 20 when the device refused the item, 23 when the driver could not get
''' the write to the device at all.
''' </summary>
Friend NotInheritable Class OASCommon

    Friend Enum OASStatusReturnValues
        Good = 0
        WriteFailure = 20
        DriverFailure = 23
    End Enum

End Class
