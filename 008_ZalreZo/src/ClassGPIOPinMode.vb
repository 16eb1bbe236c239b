''' <summary>
''' Holds a BCM pin's mode, polling rate and an untyped delegate list. ClassPollingTime throttles
''' polling. TimeToPoll returns True and records the call time once m_PollingRate seconds have
''' passed since LastPollTime, or when the clock moves backwards. LastPollTime starts a thousand
''' years back, so the first call passes. For example, with a rate of 0.5 and a last poll at
''' 10:00:00.0, a call at 10:00:00.3 gets False and one at 10:00:00.5 gets True.
''' </summary>
Public Class ClassGPIOPinMode
    Friend BCMPin As BCMPins
    Friend PinMode As PinModes
    Friend ListOfDelegates As New List(Of Object) ' as objects but will be cast later to which ever delegate is is
    Friend PollingRate As Double
    Public Sub New(NewPin As BCMPins, NewPinMode As PinModes, NewPollingRate As Double)
        BCMPin = NewPin
        PinMode = NewPinMode
        PollingRate = NewPollingRate
    End Sub
End Class

Public Class ClassPollingTime
    Private m_PollingRate As Double
    Friend LastPollTime As DateTime = DateTime.UtcNow.AddYears(-1000)
    Friend KeysToPoll As New Dictionary(Of String, Object)
    Public Sub New(NewPollRate As Double)
        m_PollingRate = NewPollRate
    End Sub

    Friend Function TimeToPoll(currentTime As DateTime) As Boolean
        If currentTime < LastPollTime Then
            ' if for some reason clock goes backwards
            LastPollTime = currentTime
            Return True
        End If
        If currentTime < LastPollTime.AddSeconds(m_PollingRate) Then
            Return False
        Else
            LastPollTime = currentTime
            Return True
        End If
    End Function

End Class
