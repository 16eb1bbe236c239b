' Plain record of one group failure: type, tag count, duration, message, time.
Imports System

Public Class GroupFailureEvent
    Property GroupType As String
    Property TagCount As Integer
    Property GroupTimeMs As Double
    Property ErrorMessage As String
    Property Timestamp As DateTime
End Class
