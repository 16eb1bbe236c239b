Imports Google.Protobuf.Reflection

Namespace CalraRen
''' <summary>
''' Every client of each kind shares these fixed IDs, so changing one breaks that sharing.
''' </summary>
Public Class RESTConstants
    Public Const UIENGINEID As String = "oas-uiengine"  'Fixed ID for all web HMI to share tags
    Public Const WEBCONFIGID As String = "oas-webconfig" 'Fixed ID for all web config web to share options
    Public Const PUBLICTOKEN As String = "public"   'Fixed ID of the LDCAdmin's Public Folder
End Class
End Namespace
