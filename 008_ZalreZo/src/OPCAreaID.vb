''' <summary>
''' Passed only as the OPC quality of a configuration value posted to clients
''' (UpdateClientTagData); the same posts elsewhere pass 192, good quality.
''' </summary>
Friend Enum OPCAreaID As Short
    Configuration = 192
End Enum
