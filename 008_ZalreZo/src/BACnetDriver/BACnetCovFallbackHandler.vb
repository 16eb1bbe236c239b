' Declares a callback that receives a single BACnet tag address.
Namespace BACnetDriver

    Public Delegate Sub BACnetCovFallbackHandler(address As BACnetTagAddress)

End Namespace
