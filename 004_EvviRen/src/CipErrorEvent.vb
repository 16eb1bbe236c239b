' Plain record of one error: time, tag count, duration, type, group.
Imports System

Public Class CipErrorEvent
    Property Timestamp As DateTime
    Property TagCount As Integer
    Property OperationTimeMs As Double
    Property ErrorType As String
    Property GroupName As String
End Class
