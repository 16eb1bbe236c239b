''' <summary>
''' The version that leads a request packet of SecureOPCSystems: version 1 is {1, function,
''' parameters}, version 2 adds the Live Data Cloud mode and host {2, mode, host, "", function,
''' parameters} (see SecureWCFOPCSystems).
''' </summary>
Friend Enum eVer
    ver1 = 1
    ver2 = 2
End Enum
