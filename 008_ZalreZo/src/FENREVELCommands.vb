''' <summary>
''' Command numbers of the binary TCP API's packets (BrilaRel.OASPacket.CommandNumber) that the
''' engine sends by name. GetVersion asks a node for its version (Response_GetVersion_6).
''' ClassicWrap carries a byte-array call (SecureOPCSystems) packed with ConfigPack for nodes of
''' version 311 and up; DirectClassic carries it unpacked. Both are numbered after the highest
''' command the engine sends (375), so the command dispatcher routes them by these names.
''' </summary>
Public Enum FENREVELCommands
    GetVersion = 300
    ClassicWrap = 376
    DirectClassic = 377
End Enum
