Partial Module RESTServiceModule

    ''' <summary>
    ''' Element 0 of the parameters of a call relayed through GetLDCData (and the version passed
    ''' to SecureGetOPCSystemsObject), which the other callers send as 1.
    ''' </summary>
    Friend Enum eOASIsCentral
        OASISNOTCENTRAL = 1
    End Enum

End Module
