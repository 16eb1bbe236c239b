' Stands in for the observation model of the MTConnect.NET library (MTConnect.Observations):
' the samples, events and conditions of an agent's current/sample (MTConnectStreams) document.

Namespace MTConnect.Observations

    ''' <summary>One named value of an observation (Result, a time-series entry, a data-set entry, a condition level).</summary>
    Public Class ObservationValue
        Public Property Key As String
        Public Property Value As String

        Public Sub New(key As String, value As String)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    Public Class Observation
        Public Property DataItemId As String
        Public Property Name As String
        Public Property Type As String
        Public Property Sequence As ULong
        Public Property Timestamp As DateTime
        Public ReadOnly Property ValueList As New List(Of ObservationValue)

        Public ReadOnly Property Values As IEnumerable(Of ObservationValue)
            Get
                Return ValueList
            End Get
        End Property
    End Class

    Public Class SampleObservation
        Inherits Observation
    End Class

    Public Class EventObservation
        Inherits Observation
    End Class

    Public Class ConditionObservation
        Inherits Observation
    End Class

End Namespace
