''' <summary>
''' Pairs a value of any type with a DateTime timestamp, both given to the constructor.
''' </summary>
Public Class ClassValueAndTimestamp
    Friend Value As Object
    Friend TimeStamp As DateTime

    Public Sub New(NewValue As Object, NewTimeStamp As DateTime)
        Value = NewValue
        TimeStamp = NewTimeStamp
    End Sub

End Class
