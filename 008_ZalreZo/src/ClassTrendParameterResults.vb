''' <summary>
''' Bundles a trend data object array, a flag telling whether the data came as protobuf, and a
''' BrilaRel.Trend_Parameters value, all set once by the constructor.
''' </summary>
Friend Class ClassTrendParameterResults
    Friend localObjects() As Object
    Friend UseProtobuf As Boolean
    Friend localTrend_Parameters As BrilaRel.Trend_Parameters
    Friend Sub New(newObjects() As Object, newUseProtobuf As Boolean, newTrend_Parameters As BrilaRel.Trend_Parameters)
        localObjects = newObjects
        UseProtobuf = newUseProtobuf
        localTrend_Parameters = newTrend_Parameters
    End Sub
End Class
