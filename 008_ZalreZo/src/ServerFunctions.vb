''' <summary>
''' The functions of the byte-array call (SecureOPCSystems) a node answers without a protobuf
''' packet; the number goes first in the function's parameters, e.g. {1, "GetVersion", {GetVersion}}.
''' </summary>
Public Enum ServerFunctions
    GetVersion = 1
End Enum
