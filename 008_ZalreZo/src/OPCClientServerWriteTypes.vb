''' <summary>
''' Passed only as the OPC quality of an alarm parameter value posted to clients
''' (UpdateClientTagData); the same posts elsewhere pass 192, good quality.
''' </summary>
Friend Enum OPCClientServerWriteTypes As Short
    DoNotPostToClients = 192
End Enum
