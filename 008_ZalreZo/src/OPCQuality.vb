' The OPC quality codes the engine posts with a value (the byte its OPC clients read).
' Callers name it Global.OPCQuality; elsewhere the same codes are written as 192 and 0.
Namespace Global
    Friend Enum OPCQuality As Short
        Bad = 0
        Good = 192
    End Enum
End Namespace
