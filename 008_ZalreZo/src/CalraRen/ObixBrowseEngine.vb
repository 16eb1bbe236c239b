Imports System.Collections.Generic

Namespace CalraRen
' The seams the oBIX browse endpoints need: permission checks, the target
' lookup, tag import, the existing tag names, the timestamp, an HTTP
' session factory and its log.
Friend NotInheritable Class ObixBrowseEngine
    ''' <summary>
    ''' Each seam is a settable delegate, so the browse endpoints can be given their own
    ''' implementations.
    ''' </summary>
    Public Property Allowed As Func(Of String, String, String, Boolean)
    Public Property Find As Func(Of String, ObixBrowseTarget)
    Public Property Import As Func(Of String, String, String(), String())
    Public Property TagNames As Func(Of IEnumerable(Of String))
    Public Property Now As Func(Of DateTimeOffset)
    Public Property Session As Func(Of oBIXDriver.ObixSessionSettings, oBIXDriver.ObixSessionLog, oBIXDriver.ObixHttpSession)
    Public Property Log As oBIXDriver.ObixSessionLog
End Class
' One oBIX target the browse endpoints work against: whether it is an oBIX
' device, whether it is licensed, and its live connection, alarm tracker
' and saved credentials.
Friend NotInheritable Class ObixBrowseTarget
    ''' <summary>
    ''' Both flags are kept on the target so the endpoints can reject it before using the client.
    ''' </summary>
    Public Property IsoBIX As Boolean
    Public Property Licensed As Boolean
    Public Property Client As oBIXDriver.ObixClientSession
    Public Property Tracker As oBIXDriver.ObixAlarmTracker
    Public Property Saved As oBIXDriver.ObixSavedCredentials
End Class
End Namespace
