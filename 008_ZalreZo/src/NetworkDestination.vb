''' <summary>
''' Slot 0 of a byte-array call (SecureOPCSystems): to the node itself, {1, method, parameters},
''' or through it to a remote SCADA host, {2, 1, host, "", method, parameters}.
''' </summary>
Public Enum NetworkDestination
    Networknode = 1
    RemoteSCADAHost = 2
End Enum
