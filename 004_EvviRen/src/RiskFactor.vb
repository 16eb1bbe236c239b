' Plain record pairing a risk type and integer value with a timestamp.
Imports System

Public Class RiskFactor
    Property RiskType As String
    Property Value As Integer
    Property Timestamp As DateTime
End Class
