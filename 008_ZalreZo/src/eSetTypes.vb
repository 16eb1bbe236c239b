''' <summary>
''' Element 0 of a CustomObjectSetValue request; the service takes 1 or more as a set with a key
''' and a value.
''' </summary>
Friend Enum eSetTypes
    SetValue = 1
End Enum
