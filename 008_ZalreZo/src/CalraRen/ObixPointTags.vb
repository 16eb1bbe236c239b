Imports System.Collections.Generic

Namespace CalraRen
' One oBIX data point the browser picked: href = the point's object
' address on the device, name = the tag's name.
Public Class ObixPointTag
    Public Property Href As String
    Public Property Name As String
End Class
' Request for a point tag group of oBIX data points.
Public Class ObixPointTagsRequest
    Public Property Group As String
    Public Property Points As List(Of ObixPointTag)
    Public Property StatusTags As Boolean
End Class
End Namespace
