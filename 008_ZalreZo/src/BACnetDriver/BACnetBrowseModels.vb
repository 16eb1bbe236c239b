' Enumerations that classify a browse node as a device, object or property, and name which
' property a node carries.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json.Linq

Namespace BACnetDriver

    Public Enum BacnetBrowseKind
        Device = 0
        [Object] = 1
        [Property] = 2
    End Enum

    Public Enum BacnetBrowseProperty
        None = 0
        PresentValue
        Units
        StateText
        OutOfService
    End Enum

End Namespace
