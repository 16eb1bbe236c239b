''' <summary>
''' Passed only as the OPC quality of a time-on and count value posted to clients
''' (UpdateClientTagData); the same posts elsewhere pass 192, good quality, from the cache and the
''' system updates alike.
''' </summary>
Friend Enum UpdateSourceTypes As Short
    Cache = 192
    System = 192
End Enum
