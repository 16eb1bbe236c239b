' Plain record of a pattern: type, occurrence count, minute span, severity.
Imports System

Public Class CipErrorPattern
    Property PatternType As String
    Property Count As Integer
    Property TimeSpanMinutes As Integer
    Property Severity As String
End Class
