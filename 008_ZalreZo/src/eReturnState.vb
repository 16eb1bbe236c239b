''' <summary>
''' What BroadcastLogData returns: 0 when the data was delivered, 2 when the sender failed and
''' the send queue has to be rebuilt.
''' </summary>
Friend Enum eReturnState
    Good = 0
    FailRebuildRequired = 2
End Enum
