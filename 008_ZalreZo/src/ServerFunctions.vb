''' <summary>
''' The parameter of a GetVersion request (SecureOPCSystems), which the other callers send as 1.
''' </summary>
Friend Enum ServerFunctions
    GetVersion = 1
End Enum
