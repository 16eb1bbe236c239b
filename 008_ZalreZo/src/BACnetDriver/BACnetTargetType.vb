' Lists target value types; the bracketed names let VB keywords serve as members.
Option Strict Off
Option Explicit On

Namespace BACnetDriver

    Public Enum BACnetTargetType
        [Boolean]
        [Integer]
        [Double]
        [String]
        DateTime
        Other
    End Enum

End Namespace
