' Declares a callback that receives a list of BACnet tag addresses.
Namespace BACnetDriver

    Public Delegate Sub BACnetCovReadHandler(addresses As IList(Of BACnetTagAddress))

End Namespace
