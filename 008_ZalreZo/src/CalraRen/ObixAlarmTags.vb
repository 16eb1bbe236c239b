Imports System.Collections.Generic

Namespace CalraRen
' oBIX "Create Alarm Tags" request: a tag group plus the alarm sources the
' browser gathered, each with the tag name to create.
Public Class ObixAlarmTagSource
    Public Property Source As String
    Public Property Name As String
End Class
''' <summary>
''' Group names the tag group; each source pairs an alarm source with its new tag name.
''' </summary>
Public Class ObixAlarmTagsRequest
    Public Property Group As String
    Public Property Sources As List(Of ObixAlarmTagSource)
End Class
End Namespace
