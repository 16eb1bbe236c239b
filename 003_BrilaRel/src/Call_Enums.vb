''' <summary>
''' Slot 0 of a legacy object-array call: 1 is handled by the node itself ({1, method, arguments}),
''' 2 is relayed to a remote SCADA host ({2, 1, host, "", method, arguments}).
''' </summary>
Friend Enum NetworkDestination
    Networknode = 1
    RemoteSCADAHost = 2
End Enum

''' <summary>
''' The version argument of legacy server functions; GetVersion is called with {1}.
''' </summary>
Friend Enum ServerFunctions
    GetVersion = 1
End Enum

''' <summary>
''' Version numbers of a call or message as a trend client sends them.
''' </summary>
Friend Enum eVer
    ver1 = 1
    ver2 = 2
End Enum
